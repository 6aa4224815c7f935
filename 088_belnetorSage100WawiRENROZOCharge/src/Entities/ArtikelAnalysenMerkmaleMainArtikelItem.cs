using System.Collections.Generic;
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{
    /// <summary>
    /// Artikel mit den dazugehörigen Analysenmerkmalen.
    /// </summary>
    public class ArtikelAnalysenMerkmaleMainArtikelItem
    {
        private ParameterBag _bag;

        /// <summary>
        /// All three lists are get-only and created here. They are never null, and callers must
        /// clear or fill them rather than assign new ones.
        /// </summary>
        public ArtikelAnalysenMerkmaleMainArtikelItem()
        {
            ArtikelAnalysenMerkmale = new List<ArtikelAnalysenMerkmaleItem>();
            // The rating and repetition lists hold the entries for the currently selected
            // characteristic only, separate from the full characteristic list.
            SelectedMerkmalBewertungen = new List<ArtikelAnalysenMerkmaleBewertungItem>();
            SelectedMerkmalWiederholungen = new List<ArtikelAnalysenMerkmaleWiederholungItem>();
            // The bag is created eagerly, and the Bag property still falls back to a new one if
            // the field is null.
            _bag = new ParameterBag();
            // This default mode marks the object as an article-characteristic form, unlike the
            // batch item, which defaults to batch analyses.
            FormMode = ChargenAnalysenEnum.FormModesAnalysenmerkmale.ArtikelAnalysenMerkmale;
        }

        #region "Stammdaten-Kopf & Artikel"

        /// <summary>
        /// ID des Mandanten       (belnetor.Stamm.ArtichelAuspraegung)
        /// </summary>
        public short Mandant { get; set; }

        /// <summary>
        /// Artikelnummer       (belnetor.Stamm.ArtichelAuspraegung)
        /// </summary>
        public string Artikelnummer { get; set; }

        /// <summary>
        /// ID der Artikelausprägung       (belnetor.Stamm.ArtichelAuspraegung)
        /// </summary>
        public int AuspraegungID { get; set; }

        /// <summary>
        /// ID der Artikelausprägung       (belnetor.Stamm.ArtichelAuspraegung)
        /// </summary>
        [SqlIgnoreProperty]
        public string abaArtikelAuspraegungID { get; set; }

        /// <summary>
        /// ID der Artikelausprägung       (belnetor.Stamm.ArtichelAuspraegung)
        /// </summary>
        [SqlIgnoreProperty]
        public string OlArtikelAuspraegungID { get; set; }

        #endregion "Stammdaten"

        #region "Artikelstammdaten"

        /// <summary>
        /// Matchcode       (belnetor.Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Matchcode { get; set; }

        /// <summary>
        /// Bezeichnung_1 im belnetor.Stamm       (belnetor.Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Bezeichnung1 { get; set; }

        /// <summary>
        /// Bezeichnung_2 im belnetor.Stamm       (belnetor.Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Bezeichnung2 { get; set; }

        /// <summary>
        /// Varianten       (belnetor.Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Variante { get; set; }

        /// <summary>
        /// Text als Summenfeld der Varianten       (belnetor.Stamm.ArtikelAuspraegung)
        /// </summary>
        public string ArtikelVariantenText { get; set; }

        /// <summary>
        /// Text als Summenfeld der Varianten inklusive Variantentitel       (belnetor.Stamm.ArtikelAuspraegung)
        /// </summary>
        public string ArtikelVariantenTextWithTitles { get; set; }

        /// <summary>
        /// Artikelgruppe       (belnetor.Stamm.ArtikelAuspraegung)
        /// </summary>
        public string Artikelgruppe { get; set; }

        /// <summary>
        /// Chargenpflicht        (belnetor.Stamm.ArtikelAuspraegung)
        /// </summary>
        public short Chargenpflicht { get; set; }
        #endregion "Stammdaten-Anreicherung"

        #region "Analysenmerkmale"

        //Artikel Analysenmerkmal Liste
        [SqlIgnoreProperty]
        public IList<ArtikelAnalysenMerkmaleItem> ArtikelAnalysenMerkmale { get; }

        //Bearbeitung von Bewertungen
        [SqlIgnoreProperty]
        public IList<ArtikelAnalysenMerkmaleBewertungItem> SelectedMerkmalBewertungen { get;  }

        //Bearbeitung von Wiederholungen
        [SqlIgnoreProperty]
        public IList<ArtikelAnalysenMerkmaleWiederholungItem> SelectedMerkmalWiederholungen { get; }

        /// <summary>
        /// If the field is null, a new bag is created, so Bag is never null. It is excluded from
        /// SQL mapping.
        /// </summary>
        [SqlIgnoreProperty]
        public ParameterBag Bag => _bag ?? (_bag = new ParameterBag());

        /// <summary>
        /// The form mode is runtime state only and is not persisted.
        /// </summary>
        [SqlIgnoreProperty]
        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode { get; set; }
        #endregion "Analysenmerkmale"
    }
}
