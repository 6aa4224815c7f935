/*
 * Holds one position of a resource list: the article and its variant, the resource it names with
 * that resource's variant, the material part kind and the batch duty. It also carries a list of
 * analysis characteristics and a parameter bag. The constructor creates both and sets the form
 * mode to resource list, so a new item is ready for that form. Callers add characteristics to the
 * existing list.
 */
using System.Collections.Generic;
using belnetor.RENROZO.Chargen;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{
    /// <summary>
    /// A position of a resource list with its analysis characteristics (row of PpsRessourcenData.Get).
    /// </summary>
    public class AnalysenMerkmaleMainRessourcenPosItem
    {
        private ParameterBag _bag;

        public AnalysenMerkmaleMainRessourcenPosItem()
        {
            AnalysenMerkmale = new List<PpsRessourcenPosAnalysenMerkmaleItem>();
            _bag = new ParameterBag();
            FormMode = ChargenAnalysenEnum.FormModesAnalysenmerkmale.PpsRessourcenliste;
        }

        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public string Matchcode { get; set; }
        public short Status { get; set; }
        public string Variante { get; set; }
        public int AuspraegungID { get; set; }
        public string ArtikelAuspraegungText { get; set; }
        public int BelPosID { get; set; }
        public int Position { get; set; }
        public string Ressourcetyp { get; set; }
        public string Ressourcenummer { get; set; }
        public string RessourceMatchcode { get; set; }
        public string PosVariante { get; set; }
        public int RessourceAuspraegungID { get; set; }
        public string RessourceAuspraegungText { get; set; }
        public short Materialteileart { get; set; }
        public short Auspraegungstyp { get; set; }
        public short Chargenpflicht { get; set; }

        /// <summary>
        /// Get-only, so characteristics are added to the list made in the constructor, never
        /// swapped for another list.
        /// </summary>
        public IList<PpsRessourcenPosAnalysenMerkmaleItem> AnalysenMerkmale { get; }

        /// <summary>
        /// Recreates the bag when the field is null, so callers always get a usable bag.
        /// </summary>
        public ParameterBag Bag => _bag ?? (_bag = new ParameterBag());

        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode { get; set; }
    }
}
