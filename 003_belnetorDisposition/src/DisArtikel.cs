/*
 * Holds one article's master data as a flat set of settable properties, with no logic beyond three
 * unit-factor getters. Other code in this namespace joins the abaDisArtikel table to per-user
 * statistics on Mandant, Artikelnummer and AuspraegungID, the same three properties that head this
 * class. The three conversion factors share one rule: a stored 0 is read back as 1, so code
 * reading them never sees zero.
 */
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Dapper;
using NLog;
using System;

namespace belnetor.Disposition
{
    public class DisArtikel
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Matchcode { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string AuspraegungText { get; set; }
        public string Hauptartikelgruppe { get; set; }
        public string Vaterartikelgruppe { get; set; }
        public string Artikelgruppe { get; set; }
        public string Basismengeneinheit { get; set; }
        public short DezimalstellenBasis { get; set; }
        public string Lagermengeneinheit { get; set; }
        public short DezimalstellenLager { get; set; }
        /// <summary>
        /// Backing field for UmrechnungsFaktorLME; it holds 0 until something assigns it, and the
        /// getter then turns that 0 into 1.
        /// </summary>
        private decimal _umrechnungsfaktorLME;

        public decimal UmrechnungsFaktorLME
        {
            get
            {
                // Reading repairs the field in place, so the getter changes state: after a read of
                // an unset or zero factor the field itself holds 1. Example: set 0, get returns 1;
                // set 2.5, get returns 2.5; a negative value passes through unchanged.
                if (_umrechnungsfaktorLME == 0)
                    _umrechnungsfaktorLME = 1;
                return _umrechnungsfaktorLME;
            }
            set { _umrechnungsfaktorLME = value; }
        }
        public string Verkaufsmengeneinheit { get; set; }
        public short DezimalstellenVK { get; set; }
        /// <summary>
        /// Same zero-means-1 rule as _umrechnungsfaktorLME; only an exact 0 is replaced.
        /// </summary>
        private decimal _umrechnungsfaktorVK;

        public decimal UmrechnungsfaktorVK
        {
            get
            {
                if (_umrechnungsfaktorVK == 0)
                    _umrechnungsfaktorVK = 1;
                return _umrechnungsfaktorVK;
            }
            set { _umrechnungsfaktorVK = value; }
        }
        public string VerpackungseinheitVK { get; set; }
        /// <summary>
        /// Third factor with the same rule. The three backing fields are independent, so repairing
        /// one on read leaves the others untouched.
        /// </summary>
        private decimal _umrechnungsfaktorVPVK;

        public decimal UmrechnungsfaktorVPVK
        {
            get
            {
                if (_umrechnungsfaktorVPVK == 0)
                    _umrechnungsfaktorVPVK = 1;
                return _umrechnungsfaktorVPVK;
            }
            set { _umrechnungsfaktorVPVK = value; }
        }
        public short Lagerfuehrung { get; set; }
        /// <summary>
        /// Stuecklistentyp, Chargenpflicht, Dispomodus and WiederbeschaffungszeitKorrektur are
        /// nullable, so an absent value stays null instead of defaulting to 0 like the neighbouring
        /// short properties.
        /// </summary>
        public short? Stuecklistentyp { get; set; }
        public short? Chargenpflicht { get; set; }
        public short IstBestellartikel { get; set; }
        public short IstVerkaufsartikel { get; set; }
        public short IstFertigungsartikel { get; set; }
        public short IstUnterbaugruppe { get; set; }
        public decimal MinimaleLosgroesse { get; set; }
        public decimal MaximaleLosgroesse { get; set; }
        public string Schwundart { get; set; }
        public decimal Schwund { get; set; }
        public short? Dispomodus { get; set; }
        public string Disponent { get; set; }
        public short Sicherheitsbestandberechnen { get; set; }
        public short Wiederbeschaffungszeit { get; set; }
        public short? WiederbeschaffungszeitKorrektur { get; set; }
        public int Planungszyklus { get; set; }
        public int Qualitaetssicherungszeit { get; set; }
        public int Beschaffungszyklus { get; set; }
        public int BZRahmen { get; set; }
        public short PpsTerminierungPufferzeitVor { get; set; }
        public short PpsTerminierungPufferzeitNach { get; set; }
        public short PpsWiederbeschaffungszeit { get; set; }
        public decimal PpsWiederbeschaffungszeitProMenge { get; set; }
        public short WiederbeschaffungszeitKomplett { get; set; }
        public decimal Dispofaktor { get; set; }
        public decimal GewichtLME { get; set; }
        public decimal Volumen { get; set; }
        public string Memo { get; set; }
        public short Aktiv { get; set; }
        public short PlanAusVKberechnen { get; set; }
        /// <summary>
        /// Only code in the same assembly can assign ArtikelTyp; other assemblies can only read it.
        /// </summary>
        public string ArtikelTyp { get; internal set; }
        public int RestlaufzeitGewoehlich { get; set; }
        public short WiederbeschaffungszeitGewoehnlich { get; set; }
        public short WiederbeschaffungszeitIntern { get; set; }
        public string Produktgruppe { get; set; }
        public short IstFavorit { get; set; }
        public decimal Produktionsgebinde { get; set; }
        public decimal Maximalbestand { get; set; }
        public DateTime? RahmenvertragBeginnFixtermin { get; set; }
        public short BedarfSicherheitsmengeAuffuellen { get; set; }
    }
}
