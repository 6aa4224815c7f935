/*
 * Links an Artikelnummer and Charge to a WEArtikelnummer and WECharge in a row of
 * dalnoViaWareneinsatz, with status fields, FABelID and Arbeitsplatznummer. The row is keyed by
 * Mandant, WareneinsatzID and MachineID, not by the article or batch fields.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("dalnoViaWareneinsatz")]
    public class ChargenWareneinsatzItem
    {
        [Key]
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public string Charge { get; set; }
        public string WEArtikelnummer { get; set; }
        public string WECharge { get; set; }
        public string Bemerkungen { get; set; }
        /// <summary>
        /// Non-nullable, so a new instance holds DateTime.MinValue until Datum is set.
        /// </summary>
        public DateTime Datum { get; set; }
        public string StatusBearbeiter { get; set; }
        public DateTime? StatusDatum { get; set; }
        public int? FABelID { get; set; }
        public string Arbeitsplatznummer { get; set; }
        [Key]
        public int WareneinsatzID { get; set; }
        [Key]
        public string MachineID { get; set; }

        public ChargenWareneinsatzItem Clone() => (ChargenWareneinsatzItem)MemberwiseClone();
    }
}
