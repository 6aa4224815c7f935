using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// One link of abaWareneinsatzSeriennummern: an output serial number (KeyValue) of a production
    /// order and an input serial number (WEKeyValue) used in it, with the feedback details behind it.
    /// </summary>
    public class WareneinsatzSeriennummernItem
    {
        public int WareneinsatzID { get; set; }
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Seriennummer { get; set; }
        public string KeyValue { get; set; }
        public decimal MengeFM { get; set; }
        public decimal MengeFMGesamt { get; set; }
        public decimal ProzAnteilMengeFM { get; set; }
        public string WEArtikelnummer { get; set; }
        public int WEAuspraegungID { get; set; }
        public string WESeriennummer { get; set; }
        public string WEKeyValue { get; set; }
        public decimal MengeMA { get; set; }
        public decimal MengeMAGesamt { get; set; }
        public decimal Faktor { get; set; }
        public bool? MitAufloesenWareneinsatz { get; set; }
        public DateTime? StatusDatum { get; set; }
        public string StatusBearbeiter { get; set; }
        public DateTime? Datum { get; set; }
        public short? StatusWareneinsatzIn { get; set; }
        public short? StatusWareneinsatzOut { get; set; }

        [SqlIgnoreProperty]
        public List<WareneinsatzSeriennummernDetailsPpsItem> PpsDetailsFertigmeldungen { get; } = new List<WareneinsatzSeriennummernDetailsPpsItem>();

        [SqlIgnoreProperty]
        public List<WareneinsatzSeriennummernDetailsPpsItem> PpsDetailsMaterial { get; } = new List<WareneinsatzSeriennummernDetailsPpsItem>();

        /// <summary>
        /// Sums the loaded feedback details into MengeFM and MengeMA.
        /// </summary>
        public void RefreshMengen()
        {
            MengeFM = PpsDetailsFertigmeldungen.Sum(d => d.Menge);
            MengeMA = PpsDetailsMaterial.Sum(d => d.Menge);
        }
    }
}
