/*
 * Row of dalnoViaWareneinsatz keyed by MachineID, Mandant and WareneinsatzID, pairing an article
 * and charge with a WE article and charge, plus remarks, date, status user and date, FABelID and
 * workplace.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("dalnoViaWareneinsatz")]
    public class ChargenWareneinsatzItem
    {
        /// <summary>
        /// Artikelnummer and Charge carry no KeyAttribute; only MachineID, Mandant and
        /// WareneinsatzID do.
        /// </summary>
        public string Artikelnummer { get; set; } = "";
        public string Charge { get; set; } = "";
        [belnetor.Data.KeyAttribute()]
        public string MachineID { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public Int16 Mandant { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int32 WareneinsatzID { get; set; }
		public string WEArtikelnummer { get; set; } = "";
        public string WECharge { get; set; } = "";

        public string Bemerkungen { get; set; }
        public DateTime Datum { get; set; }
        public string StatusBearbeiter { get; set; }
        public DateTime? StatusDatum { get; set; }
        public Int32? FABelID { get; set; }
        public string Arbeitsplatznummer { get; set; }

        public ChargenWareneinsatzItem Clone()
        {
            return (ChargenWareneinsatzItem)(this.MemberwiseClone());
        }
    }
}
