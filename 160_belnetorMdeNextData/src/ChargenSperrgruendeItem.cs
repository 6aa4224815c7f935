/*
 * Row of dalnoViaSperrgruende keyed by Artikelnummer, Charge, Mandant, Sperrgrund and
 * AuspraegungID, recording one Sperrgrund of a charge with lock and release user and date plus
 * Massnahme and Kommentar texts.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("dalnoViaSperrgruende")]
    public class ChargenSperrgruendeItem
    {
		[belnetor.Data.KeyAttribute()]
		public string Artikelnummer { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public string Charge { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
        public Int16 Mandant { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int32 Sperrgrund { get; set; }

		public string Bezeichnung { get; set; }
        /// <summary>
        /// IstGesperrt is a plain short here with no Boolean wrapper, unlike
        /// KontokorrentItem.IstGesperrt.
        /// </summary>
        public Int16 IstGesperrt { get; set; }
        public string GesperrtBearbeiter { get; set; }
        public DateTime? GesperrtDatum { get; set; }
        public string FreigabeBearbeiter { get; set; }
        public DateTime? FreigabeDatum { get; set; }
        public string Massnahme { get; set; }
        public string Kommentar { get; set; }

        [belnetor.Data.KeyAttribute()]
        public Int32 AuspraegungID { get; set; }

        public ChargenSperrgruendeItem Clone()
        {
            return (ChargenSperrgruendeItem)(this.MemberwiseClone());
        }
    }
}
