/*
 * Data holder that SqlTableInstruction ties to abaMDEGeraete, with MachineID and AppName marked
 * Key. It stores the app version, editor, last login date, last-used MDE code and IP address.
 */
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMDEGeraete")]
    public class MDEGeraeteItem
    {
        /// <summary>
        /// MachineID and AppName start as empty strings, so a fresh instance has non-null key
        /// values before they are set.
        /// </summary>
        [Key]
        public string MachineID { get; set; } = "";

        [Key]
        public string AppName { get; set; } = "";

        public string AppVersion { get; set; }

        public string Bearbeiter { get; set; }

        public DateTime? DatumLetzteAnmeldung { get; set; }

        public string MdeKennzeichenLetzteVerwendung { get; set; }

        public string IpAddress { get; set; }

        /// <summary>
        /// MemberwiseClone makes a shallow copy, but every field is a string, a DateTime? or a
        /// value type, so reassigning a property on the copy leaves the original unchanged.
        /// </summary>
        public MDEGeraeteItem Clone()
        {
            return (MDEGeraeteItem)this.MemberwiseClone();
        }

    }
}
