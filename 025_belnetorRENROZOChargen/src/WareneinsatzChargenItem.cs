using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// One link of abaWareneinsatzChargen: an output batch (KeyValue) of a production order and an
    /// input batch (WEKeyValue) used in it, with the feedback details behind the quantities.
    /// </summary>
    public class WareneinsatzChargenItem
    {
        public int WareneinsatzID { get; set; }
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Charge { get; set; }
        public string KeyValue { get; set; }
        public decimal MengeFM { get; set; }
        public decimal MengeFMGesamt { get; set; }
        public decimal ProzAnteilMengeFM { get; set; }
        public string WEArtikelnummer { get; set; }
        public int WEAuspraegungID { get; set; }
        public string WECharge { get; set; }
        public string WEKeyValue { get; set; }
        public decimal MengeMA { get; set; }
        public decimal MengeMAGesamt { get; set; }
        public decimal Faktor { get; set; }
        public bool? MitAufloesenWareneinsatz { get; set; }
        public DateTime? StatusDatum { get; set; }
        public string StatusBearbeiter { get; set; }
        public DateTime? Datum { get; set; }

        [SqlIgnoreProperty]
        public List<WareneinsatzChargenDetailsPpsItem> PpsDetailsFertigmeldungen { get; } = new List<WareneinsatzChargenDetailsPpsItem>();

        [SqlIgnoreProperty]
        public List<WareneinsatzChargenDetailsPpsItem> PpsDetailsMaterial { get; } = new List<WareneinsatzChargenDetailsPpsItem>();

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
