/*
 * Carries the values of one captured document position as settable properties on top of the
 * inherited position reference; it holds no logic, so keeping related properties consistent is
 * left to the code that fills and reads it.
 */
using System;
using belnetor.Mde;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.DataServices
{
    /// <summary>
    /// Unset properties keep their type defaults: null for strings and ArtikelItem, zero for
    /// numbers, DateTime.MinValue for dates, and the zero value for the enum properties.
    /// </summary>
    public class BelegErfassungPosition : MdeBelegPositionReferenz
    {
        public ArtikelItem ArtikelItem { get; set; }
        public int MdeBelPosStID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string EANNummer { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Mengeneinheit { get; set; }
        public short MengeArt { get; set; }
        public decimal Einzelpreis { get; set; }
        public decimal Gesamtpreis { get; set; }
        public decimal Rabatt { get; set; }
        public decimal Rabattbetrag { get; set; }
        /// <summary>
        /// Nachweispflicht and Chargenpflicht are stored here as short and again as bool in
        /// IstNachweispflicht and IstChargenpflicht; nothing here keeps the two forms in step.
        /// </summary>
        public short Nachweispflicht { get; set; }
        public short Chargenpflicht { get; set; }
        public int SollbelegBelPosId { get; set; }
        public int LagerplatzID { get; set; }
        public int HerkunftsLPKennung { get; set; }
        public bool IstNachweispflicht { get; set; }
        public bool IstChargenpflicht { get; set; }
        public bool MitPaletten { get; set; }
        public int PaletteID { get; set; }
        public string Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int StID { get; set; }
        public int PosIndex { get; set; }
        public MdePositionsType PosType { get; set; }
        public string MengeBasisEinheit { get; set; }
        public string UUIDParent { get; set; }
        public string LagerassistentGuid { get; set; }
        public string Variante { get; set; }
        public string Memo { get; set; }
        public string BearbeitetVon { get; set; }
        public string FarbeIDHex { get; set; }
        public MdeStuecklistenTypen StuecklistenTyp { get; set; }
        public decimal MengeFaktor { get; set; }
        public DateTime MdeErfassungBeginn { get; set; }
        public DateTime MdeErfassungEnde { get; set; }
        /// <summary>
        /// The duration is stored on its own and is not computed from MdeErfassungBeginn and
        /// MdeErfassungEnde; the pause duration below works the same way.
        /// </summary>
        public decimal MdeErfassungDauer { get; set; }
        public DateTime MdeErfassungPauseBeginn { get; set; }
        public DateTime MdeErfassungPauseEnde { get; set; }
        public decimal MdeErfassungPauseDauer { get; set; }
        public decimal MengeBasisMin { get; set; }
        public decimal MengeBasisMax { get; set; }
        public decimal MengeUmrechnung { get; set; }
        public short MengeNKS { get; set; }
        /// <summary>
        /// Differs from MengeBasisEinheit only in letter case, so the two are distinct properties
        /// with independent values.
        /// </summary>
        public string MengeBasiseinheit { get; set; }
        public short MengeBasisNKS { get; set; }
        public string InBearbeitung { get; set; }
        public short SperrStatus { get; set; }
        public string ScanValue { get; set; }
        public string ChargenShow { get; set; }
        public string SeriennummernShow { get; set; }

    }
}
