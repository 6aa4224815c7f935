/*
 * Holds one material position of a production order: its document keys, state flags, resource data
 * and batch duty. It also carries a list of the position's analysis characteristics and a
 * parameter bag for extra values. The constructor creates the list and the bag and sets the form
 * mode to production order, so a new item is ready for that form. Callers fill the list in place,
 * since the property has no setter.
 */
using System.Collections.Generic;
using belnetor.RENROZO.Chargen;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{
    /// <summary>
    /// A material position of a production order with its analysis characteristics (row of PpsFaBelegeData.Get).
    /// </summary>
    public class AnalysenMerkmaleMainFaBelegPositionItem
    {
        private ParameterBag _bag;

        public AnalysenMerkmaleMainFaBelegPositionItem()
        {
            AnalysenMerkmale = new List<PpsFaBelegePositionenAnalysenMerkmaleItem>();
            _bag = new ParameterBag();
            // Callers may change the mode afterwards through the setter.
            FormMode = ChargenAnalysenEnum.FormModesAnalysenmerkmale.PpsFertigungsauftrag;
        }

        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string Artikelnummer { get; set; }
        public string Matchcode { get; set; }
        public string Auspraegung1 { get; set; }
        public string Auspraegung2 { get; set; }
        public string Variante { get; set; }
        public int AuspraegungID { get; set; }
        public string ArtikelAuspraegungText { get; set; }
        public bool IstEingelastet { get; set; }
        public bool IstBegonnen { get; set; }
        public bool IstBeendet { get; set; }
        public bool Aktiv { get; set; }
        public int BelPosID { get; set; }
        public int Position { get; set; }
        public string RessourceTyp { get; set; }
        public string RessourceNummer { get; set; }
        public string PosMatchcode { get; set; }
        public int PosAuspraegungID { get; set; }
        public string PosAuspraegungText { get; set; }
        public short Materialteileart { get; set; }
        public short Chargenpflicht { get; set; }

        /// <summary>
        /// Get-only, so the list made in the constructor is the one every caller fills and reads.
        /// </summary>
        public IList<PpsFaBelegePositionenAnalysenMerkmaleItem> AnalysenMerkmale { get; }

        /// <summary>
        /// Recreates the bag if the field is null, so Bag never returns null.
        /// </summary>
        public ParameterBag Bag => _bag ?? (_bag = new ParameterBag());

        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode { get; set; }
    }
}
