/*
 * Storage place entity whose two short flags use -1 for true and 0 for false, with bool wrappers
 * that convert both ways. The getters test for exactly -1, so any other stored value, such as 1,
 * reads as false. Lagerort carries SqlIgnoreProperty and stays null unless it is assigned. Clone
 * gives a shallow copy, so the copy and the original share the same Lagerort instance.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Maps to table ELBELORLagerplaetze; PlatzID and Mandant together form the key.
    /// </summary>
    [SqlTableInstruction("ELBELORLagerplaetze", "Lagerplatz")]
    public class LagerplaetzeItem : UserDefinedFieldEntityBase
    {
        [SqlIgnoreProperty]
        public LagerorteItem Lagerort { get; set; }

        /// <summary>
        /// Returns the same text as the second argument of the class's SqlTableInstruction.
        /// </summary>
        public override string UserDefinedFieldsClassName => "Lagerplatz";

        [Key]
        public int PlatzID { get; set; }

        [Key]
        public short Mandant { get; set; }
        public string Lagerkennung { get; set; }
        public int? Dimension1 { get; set; }
        public int? Dimension2 { get; set; }
        public int? Dimension3 { get; set; }
        public short? Dimensionsebene { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string Platzbezeichnung { get; set; }
        public short IstGesperrt { get; set; }

        [SqlIgnoreProperty]
        public bool IstGesperrtBool
        {
            get
            {
                return IstGesperrt == -1;
            }
            set
            {
                if (value) IstGesperrt = -1;
                else IstGesperrt = 0;
            }
        }

        public short IstGesperrtInventur { get; set; }

        [SqlIgnoreProperty]
        public bool IstGesperrtInventurBool
        {
            get
            {
                return IstGesperrtInventur == -1;
            }
            set
            {
                if (value) IstGesperrtInventur = -1;
                else IstGesperrtInventur = 0;
            }
        }

        public LagerplaetzeItem Clone()
        {
            return (LagerplaetzeItem)MemberwiseClone();
        }
    }
}
