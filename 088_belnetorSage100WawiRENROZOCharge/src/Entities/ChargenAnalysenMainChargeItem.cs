using System;
using System.Collections.Generic;
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{
    /// <summary>
    /// Repräsentiert eine Charge mit Kopfdaten und Liste der Artikel-Analysenmerkmale.
    /// </summary>
    public class ChargenAnalysenMainChargeItem
    {
        /// <summary>
        /// The bag holds extra runtime values beside the mapped columns.
        /// </summary>
        private ParameterBag _bag;

        /// <summary>
        /// Analysen is get-only, so this list is the only one the item ever has. Callers fill it
        /// and never replace it.
        /// </summary>
        public ChargenAnalysenMainChargeItem()
        {
            Analysen = new List<ChargenAnalysenItem>();
            _bag = new ParameterBag();
            // This default mode marks the object as a batch-analysis form. The article counterpart
            // sets ArtikelAnalysenMerkmale instead.
            FormMode = ChargenAnalysenEnum.FormModesAnalysenmerkmale.ChargenAnalysen;
        }

        #region "Stammdaten-Kopf & Charge"

        /// <summary>
        /// ID des Mandanten       (Stamm.ArtichelAuspraegung)
        /// </summary>
        public short Mandant { get; set; }

        /// <summary>
        /// Artikelnummer       (Stamm.ArtichelAuspraegung)
        /// </summary>
        public string Artikelnummer { get; set; }

        /// <summary>
        /// ID der Artikelausprägung       (Stamm.ArtichelAuspraegung)
        /// </summary>
        public int AuspraegungID { get; set; }

        /// <summary>
        /// Chargennummer
        /// </summary>
        public string Charge { get; set; }

        /// <summary>
        /// Verfallsdatum der Charge (Datum) gspeichertes Datum / berechnetes Datum wird ABAAPP.
        /// </summary>
        public DateTime Verfallsdatum { get; set; }

        /// <summary>
        /// Artikel - Chargennummer des Artikels wurde id der Datenbank sein     (Stamm.AnalyseIntervall)
        /// </summary>
        [SqlIgnoreProperty]
        public string abaArtikelCharge { get; set; }
        #endregion "Stammdaten"

        #region "Artikelstammdaten"

        /// <summary>
        /// Matchcode       (Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Matchcode { get; set; }

        /// <summary>
        /// Bezeichnung_1 im Stamm       (Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Bezeichnung1 { get; set; }

        /// <summary>
        /// Bezeichnung_2 im Stamm       (Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Bezeichnung2 { get; set; }

        /// <summary>
        /// Varianten       (Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Variante { get; set; }

        /// <summary>
        /// Text als Summenfeld der Varianten       (Stamm.ArtikelAuspraegung)
        /// </summary>
        public string ArtikelVariantenText { get; set; }

        /// <summary>
        /// Text als Summenfeld der Varianten inklusive Variantentitel       (Stamm.ArtikelAuspraegung)
        /// </summary>
        public string ArtikelVariantenTextWithTitles { get; set; }

        /// <summary>
        /// Artikelgruppe       (Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Artikelgruppe { get; set; }

        /// <summary>
        /// Chargenpflicht        (Stamm.ArtikelAuspraegung)
        /// </summary>
        public short Chargenpflicht { get; set; }
        #endregion "Artikelstammdaten-Anreicherung"

        #region "Analysenmerkmale"

        //Artikel Analysenmerkmal Liste
        [SqlIgnoreProperty]
        public IList<ChargenAnalysenItem> Analysen { get; }

        /// <summary>
        /// If the field is null, a new bag is created, so Bag is never null. It is excluded from
        /// SQL mapping like the other runtime-only members.
        /// </summary>
        [SqlIgnoreProperty]
        public ParameterBag Bag => _bag ?? (_bag = new ParameterBag());

        /// <summary>
        /// The form mode is runtime state only and is not read from or written to the database.
        /// </summary>
        [SqlIgnoreProperty]
        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode { get; set; }

        #endregion "Analysenmerkmale"

    }
}
