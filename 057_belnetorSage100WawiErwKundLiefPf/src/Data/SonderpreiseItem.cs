using System;

namespace belnetor.ErwKundLiefPflege.ErwPreiserfassung
{
    /// <summary>
    /// A special unit price of an account for an article (row of abaErwPreiserfassungSonderpreise).
    /// </summary>
    public class SonderpreiseItem
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public string Kto { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public int PreislisteID { get; set; }
        public DateTime? DatumVon { get; set; }
        public DateTime? DatumBis { get; set; }
        public int? KalenderwocheVon { get; set; }
        public int? KalenderwocheBis { get; set; }
        public decimal? AbMengeBasis { get; set; }
        public decimal? Einzelpreis { get; set; }
        public decimal? EinzelpreisListe { get; set; }
        public short MengeArt { get; set; }
        public string Referenz { get; set; }

        // the line's unit factors the lookup was made with (sales unit, packaging per sales unit, purchase unit)
        internal decimal UmrechnungsfaktorVK, UmrechnungsfaktorVPVK, UmrechnungsfaktorEK;

        /// <summary>
        /// The price per base unit: the price divided by the factor of its quantity kind (sales or purchase side).
        /// </summary>
        public decimal EinzelpreisBasis(int erfassungsart)
        {
            decimal faktor = 1;
            if (MengeArt == 1)
                faktor = erfassungsart == 4100 ? UmrechnungsfaktorEK : UmrechnungsfaktorVK;
            else if (MengeArt == 2)
                faktor = UmrechnungsfaktorVK * UmrechnungsfaktorVPVK;
            return faktor == 0 ? 0 : (Einzelpreis ?? 0) / faktor;
        }
    }
}
