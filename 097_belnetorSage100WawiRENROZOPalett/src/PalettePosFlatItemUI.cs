/*
 * Holds the values of one Paletten position as a flat row. Its key combines Versandeinheit,
 * Belegjahr and StID, and the nullable members allow fields that have no value.
 */
#region Using Directives

using belnetor.Shared;

#endregion

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData
{
    public class PalettePosFlatItemUI
    {
        #region Constructor

        public PalettePosFlatItemUI() { }

        #endregion

        #region Properties

        public string BuchungsKey { get; set; }
        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int StID { get; set; }
        public string Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        public decimal? Menge { get; set; }
        public virtual string Mengeneinheit { get; set; }
        public short? MengeNKS { get; set; }
        public decimal? MengeBasis { get; set; }
        public virtual string MengeBasisEinheit { get; set; }
        public short? MengeBasisNKS { get; set; }
        public string ChargenShow { get; set; }
        public string SeriennummernShow { get; set; }
        public FreigabeStatus FreigabeStatus { get; set; }
        public int? LfdNummerInFA { get; set; }
        public byte[] Timestamp { get; set; }
        /// <summary>
        /// Read-only key built from three fields: Versandeinheit 1001, Belegjahr 24 and StID 5 give
        /// 1001::24::5, so two rows with equal values share a key. Because it is public,
        /// GetProperties returns this computed property too.
        /// </summary>
        public string PalettePosKey { get => $"{Versandeinheit}::{Belegjahr}::{StID}"; }

        #endregion

        /// <summary>The properties a row carries to and from its data container.</summary>
        public System.Reflection.PropertyInfo[] GetProperties() => GetType().GetProperties();
    }
}
