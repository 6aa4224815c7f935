/*
 * Holds one entry's values as public settable properties with no validation, plus a Clone method
 * that returns a shallow copy. Every property is a value type, a nullable value type or a string,
 * so a clone shares no mutable state with its source.
 */
using System;

namespace belnetor.Disposition.Dispoverlauf
{

    public class DispoverlaufItem
    {
        /// <summary>
        /// Sets nothing, so strings start as null, numbers as zero, bools as false and DateTime
        /// properties as DateTime.MinValue until a caller assigns them.
        /// </summary>
        public DispoverlaufItem() { }

        public short ManId { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Standort { get; set; }
        /// <summary>
        /// Erfassungsart, Jahr and Menge are nullable, so readers must handle null, unlike the
        /// non-nullable quantity fields such as DispomengeGesamt.
        /// </summary>
        public short? Erfassungsart { get; set; }
        public string Belegart { get; set; }
        public string Belegkennzeichen { get; set; }
        public DateTime Termin { get; set; }
        public string Woche { get; set; }
        public short? Jahr { get; set; }
        public int BelegHandle { get; set; }
        public int Belegnummer { get; set; }
        public string Kto { get; set; }
        public string KtoMatchcode { get; set; }
        public int VorID { get; set; }
        public int VorPosID { get; set; }
        public decimal? Menge { get; set; }
        public decimal DispomengeGesamt { get; set; }
        public string Basismengeneinheit { get; set; }
        public short DezimalstellenBasis { get; set; }
        public bool BestaetigterLiefertermin { get; set; }
        public bool ShowMenge { get; set; }
        public int SortIndex { get; set; }
        public int DispoMatchcode { get; set; }
        public int DispoType { get; set; }
        public int Id { get; set; }
        public int ParentId { get; set; }
        public decimal Einkauf { get; set; }
        public decimal Verkauf { get; set; }
        public decimal Produktion { get; set; }
        public decimal Bestand { get; set; }
        public int Ebene { get; set; }
        public string Fertigungsartikel { get; set; }
        public string FertigungsartikelMatchcode { get; set; }
        public DateTime FAEingelastetAm { get; set; }
        public DateTime FAGeaendertAm { get; set; }


        public DispoverlaufItem Clone()
        {
            // MemberwiseClone copies each backing field; strings are immutable, so changing the
            // clone's properties never alters the original.
            var dispoverlaufItem = (DispoverlaufItem)MemberwiseClone();
            return dispoverlaufItem;
        }

    }

}
