/*
 * Maps a row of abaEigenschaften keyed by Mandant, Typ, Eigenschaft and Bereich. Wert is stored as
 * a string with an optional Datentyp and a nullable short Cache flag, which CacheBool exposes.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaEigenschaften")]
    public class EigenschaftenItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public short Typ { get; set; }
        [Key]
        public int Eigenschaft { get; set; }
        [Key]
        public string Bereich { get; set; }
        public string Bezeichnung { get; set; }
        public string Wert { get; set; }
        public short? Datentyp { get; set; }
        public short? Cache { get; set; }

        [SqlIgnoreProperty]
        public bool? CacheBool
        {
            // Three states: null stays null, -1 reads true, and any other number, such as 0, 1 or
            // 5, reads false.
            get => Cache != null ? Cache == -1 : (bool?)null;
            set
            {
                // Writes back the -1/0 convention, so setting true and then reading Cache gives
                // -1, not 1.
                if (value == null) Cache = null;
                else if (value == true) Cache = -1;
                else Cache = 0;
            }
        }

        public EigenschaftenItem Clone() => (EigenschaftenItem)MemberwiseClone();
    }
}
