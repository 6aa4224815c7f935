/*
 * Holds one Paletten row with stock, quantity and edit state. Key joins Versandeinheit, Belegjahr
 * and StID in the same way as PalettePosKey in PalettePosFlatItemUI.
 */
#region Using Directives


#endregion

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData
{
    public class PalettenUI
    {
        #region Constructor

        public PalettenUI() { }

        #endregion

        #region Properties

        public string Versandeinheit { get; set; }
        public string VersandeinheitFormatiert { get; set; }
        public short Belegjahr { get; set; }
        public int StID { get; set; }
        public string Lagerkennung { get; set; }
        public int PlatzID { get; set; }
        public string Kurzbezeichnung { get; set; }
        public decimal Bestand { get; set; }
        public decimal Menge { get; set; }
        public string Mengeneinheit { get; set; }
        public short MengeNks { get; set; }
        public string GUID { get; set; }
        /// <summary>
        /// Versandeinheit is text here, so it enters the key as given: the values V1, 24 and 5 give
        /// V1::24::5. VersandeinheitFormatiert plays no part in the key.
        /// </summary>
        public string Key { get => $"{Versandeinheit}::{Belegjahr}::{StID}"; }
        public bool Dirty { get; set; }
        public bool Deleted { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Charge { get; set; }
        public string Seriennummern { get; set; }

        public string FreigabeStatus { get; set; }

        public bool IstManuell { get; set; }
        #endregion
    }
}
