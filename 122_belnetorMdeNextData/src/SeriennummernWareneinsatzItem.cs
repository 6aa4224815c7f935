/*
 * Data holder that SqlTableInstruction ties to abaSeriennummernWareneinsatz, keyed by Mandant,
 * MachineID and WareneinsatzID. It pairs an article and serial number with a WE article and serial
 * number. It also records status, production and feedback references, and an optional charge link
 * with a quantity.
 */
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaSeriennummernWareneinsatz")]
    public class SeriennummernWareneinsatzItem
    {
        [Key]
        public short Mandant { get; set; }

        [Key]
        public string MachineID { get; set; }

        [Key]
        public int WareneinsatzID { get; set; }

        public string Artikelnummer { get; set; }

        public string Seriennummer { get; set; }

        public string WEArtikelnummer { get; set; }

        public string WESeriennummer { get; set; }

        public string Bemerkungen { get; set; }

        /// <summary>
        /// Non-nullable, so an instance never given a date holds DateTime.MinValue, unlike the
        /// nullable StatusDatum.
        /// </summary>
        public DateTime Datum { get; set; }

        public string StatusBearbeiter { get; set; }

        public DateTime? StatusDatum { get; set; }

        public int? FABelID { get; set; }

        public string Arbeitsplatznummer { get; set; }

        public int? RueckmeldungId { get; set; }

        /// <summary>
        /// This and WareneinsatzIdCharge mirror the key's MachineID and WareneinsatzID, which
        /// suggests a link to another row; both may be null.
        /// </summary>
        public string MachineIdCharge { get; set; }

        public int? WareneinsatzIdCharge { get; set; }

        public string WECharge { get; set; }

        /// <summary>
        /// Nullable decimal, so null means no quantity rather than 0.
        /// </summary>
        public decimal? WEChargeMenge { get; set; }

        public SeriennummernWareneinsatzItem Clone()
        {
            return (SeriennummernWareneinsatzItem)this.MemberwiseClone();
        }
    }
}
