/*
 * Describes one position of a production order, and most of its quantity, time and reference
 * fields are nullable. RessourceNummerAg is its only member with logic: the getter returns the
 * assigned value unless that value is blank, and otherwise returns AGRessourceNummerAg.
 * BelAGPosID, AGMatchcode and AGRessourceNummerAg carry SqlIgnoreProperty. A caller must assign
 * them, or the fallback yields null.
 */
namespace belnetor.Mde.Next.Data
{
    using belnetor.Extensions.Data;

    public class FaBelegPositionItem
    {
        private string _ressourceNummerAg;
        public int BelPosID { get; set; }
        public int BelID { get; set; }
        public short Mandant { get; set; }
        public short? Position { get; set; }
        public int? BelIDNachfolger { get; set; }
        public string RessourceTyp { get; set; }
        public string RessourceNummer { get; set; }
        public string ArbeitsgangNummer { get; set; }
        public string Matchcode { get; set; }
        public string Dimensionstext { get; set; }
        public decimal? Menge { get; set; }
        public int? MengeNKS { get; set; }
        public string MengeBerechnung { get; set; }
        public string MengeDimensionen { get; set; }
        public decimal? Umrechnungsfaktor { get; set; }
        public bool IstEinmalmenge { get; set; }
        public decimal? SollStueckzeit { get; set; }
        public decimal? IstStueckzeit { get; set; }
        public string Lagermengeneinheit { get; set; }
        public decimal? Sollmenge { get; set; }
        public decimal? Fertigungmenge { get; set; }
        public decimal? Istmenge { get; set; }
        public int? AuspraegungID { get; set; }
        public int? PlatzID { get; set; }
        public string Materialteileart { get; set; }
        public string RessourceNummerAg 
        { get {
                // A null, empty or whitespace-only stored value falls back, so assigning blank
                // text does not clear what is read. For example, if "  " is set and
                // AGRessourceNummerAg is "M12", the getter reads "M12".
                if (string.IsNullOrWhiteSpace(_ressourceNummerAg))
                {
                    return AGRessourceNummerAg;
                }
                else
                {
                    return _ressourceNummerAg;
                }
            }
            set { _ressourceNummerAg = value; }
        }
        public short KapazAnzahlMax { get; set; }

        public decimal MindestmengeAG { get; set; }

        public bool Aktiv { get; set; }

        [SqlIgnoreProperty]
        public int BelAGPosID { get; set; }

        [SqlIgnoreProperty]
        public string AGMatchcode { get; set; }

        [SqlIgnoreProperty]
        public string AGRessourceNummerAg { get; set; }
    }
}
