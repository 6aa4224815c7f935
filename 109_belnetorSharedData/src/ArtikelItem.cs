/*
 * Carries one article row together with its user-defined fields and three child lists: variants,
 * Stueckliste lines and per-language descriptions. The lists start empty and are filled by
 * whatever code loads the article. The scalar properties hold the row values. Nullable types mark
 * values that may be missing, while plain bool and value-type properties read false or zero until
 * set. ColliMengeArt has no backing field: each read derives it from the user-defined field
 * USER_MengeArtColli.
 */
using System;
using System.Collections.Generic;
using belnetor.Shared.FromSage;

namespace belnetor.Shared.Data
{
    public class ArtikelItem : UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Each entity type returns its own fixed name here; the child types report
        /// "ArtikelVarianten", "ArtikelStueckliste" and "ArtikelBezeichnung" instead.
        /// </summary>
        public override string UserDefinedFieldsClassName
        {
            get { return "Artikel"; }
        }
        public string Artikelnummer { get; set; }
        // the article number as the availability handler (102) names it
        public string EindeutigeArtikelnummer => Artikelnummer;
        public short Mandant { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Matchcode { get; set; }
        public string Langtext { get; set; }
        public string Dimensionstext { get; set; }
        public string Memo { get; set; }
        public string Artikelgruppe { get; set; }

        /// <summary>
        /// From here on, the nullable numbers stay null when no value is present, and C# arithmetic
        /// with a null decimal? yields null. A caller applying UmrechnungsfaktorVK, for example,
        /// must supply a default first.
        /// </summary>
        public string Ersatzartikelnummer { get; set; }
        public string Hersteller { get; set; }
        public string HArtikelnummer { get; set; }
        public short? Steuerklasse { get; set; }
        public short? Erloescode { get; set; }
        public short? Wareneingangscode { get; set; }
        public short? Wareneinsatzcode { get; set; }
        public short? Warenbestandcode { get; set; }
        public string SachkontoVK { get; set; }
        public string SachkontoEK { get; set; }
        public string SachkontoWZ { get; set; }
        public string SachkontoWB { get; set; }
        public bool IstEinmalartikel { get; set; }
        public bool IstProvisionierbar { get; set; }
        public short? Nachweispflicht { get; set; }
        public string Verkaufsmengeneinheit { get; set; }
        public string MengenberechnungVK { get; set; }
        public short? DezimalstellenVK { get; set; }
        public decimal? UmrechnungsfaktorVK { get; set; }
        public string VerpackungseinheitVK { get; set; }
        public decimal? UmrechnungsfaktorVPVK { get; set; }
        public short? PreiseinheitVK { get; set; }
        public string Basismengeneinheit { get; set; }
        public short? DezimalstellenBasis { get; set; }
        public string Lagermengeneinheit { get; set; }
        public short? DezimalstellenLager { get; set; }
        public decimal? UmrechnungsFaktorLME { get; set; }
        public bool Lagerfuehrung { get; set; }
        public bool Lagerplatzzuordnung { get; set; }
        public string Gewichtseinheit { get; set; }
        public short? PreispflegeEK { get; set; }
        public bool IstBestellartikel { get; set; }
        public bool IstVerkaufsartikel { get; set; }
        public short? Stuecklistentyp { get; set; }
        public bool IstKundenkartei { get; set; }
        public bool IstLieferantenkartei { get; set; }
        public bool IstRabattfaehig { get; set; }
        public decimal? Gemeinkostenzuschlag { get; set; }
        public decimal? Bezugskostenzuschlag { get; set; }
        public decimal? Gewinnzuschlag { get; set; }
        public string Bewertungssatz { get; set; }
        public string Kostenstelle { get; set; }
        public string Kostentraeger { get; set; }
        public bool IstFavorit { get; set; }
        public bool IstVorlage { get; set; }
        public short? Chargenpflicht { get; set; }
        public string Warennummer { get; set; }
        public string Ursprungsregion { get; set; }
        public string Ursprungsland { get; set; }
        public decimal? StatWertEingang { get; set; }
        public decimal? StatWertVersendung { get; set; }
        public decimal? Eigenmasse { get; set; }
        public string Rabattgruppe { get; set; }
        public decimal? Laenge { get; set; }
        public decimal? Breite { get; set; }
        public decimal? Hoehe { get; set; }
        public string IntrastatMengeneinheit { get; set; }
        public decimal? UmrechnungsfaktorIntraME { get; set; }
        public short? DezimalstellenIntraME { get; set; }
        public string Hauptartikelgruppe { get; set; }
        public string Vaterartikelgruppe { get; set; }
        public string Grundpreiseinheit { get; set; }
        public decimal? UmrechnungsfaktorGP { get; set; }
        public decimal? GrundpreisBasis { get; set; }
        public int? PlatzID { get; set; }
        public string Entnahmeverfahren { get; set; }
        public string Variante { get; set; }
        public short? Inventurmethode { get; set; }
        public bool Aktiv { get; set; }
        public short? Artikelart { get; set; }
        public string RessourcenRef { get; set; }
        public string Zeichnungsnummer { get; set; }
        public string GemeinkostenID { get; set; }
        public decimal? MinimaleLosgroesse { get; set; }
        public decimal? MaximaleLosgroesse { get; set; }
        public bool IstFertigungsartikel { get; set; }
        public bool IstUnterbaugruppe { get; set; }
        public bool IstErsatzteil { get; set; }
        public bool IstVerschleissteil { get; set; }
        public string Schwundart { get; set; }
        /// <summary>
        /// Schwund, DezimalstellenPreis, KalkulationsLosgroesse and Besteuerungsart are not
        /// nullable, so an item whose values were never set reports 0 for them, not null.
        /// </summary>
        public decimal Schwund { get; set; }
        public bool PKonfigIstKonfigArtikel { get; set; }
        public string PKonfigAnwendung { get; set; }
        public bool IstFremdleistung { get; set; }
        public short DezimalstellenPreis { get; set; }
        public bool Verbrauchsteuer { get; set; }
        public short? StatVerfahren { get; set; }
        public string Bestimmungsregion { get; set; }
        public decimal KalkulationsLosgroesse { get; set; }
        /// <summary>
        /// The HTML and RTF forms of Dimensionstext and Langtext are separate properties; nothing
        /// here keeps them in step with the plain texts.
        /// </summary>
        public string DimensionstextHTML { get; set; }
        public string DimensionstextRTF { get; set; }
        public short Besteuerungsart { get; set; }
        public string LangtextHTML { get; set; }
        public string LangtextRTF { get; set; }
        public short? Herkunft { get; set; }
        public bool IstSkontierfaehig { get; set; }


        /// <summary>
        /// Read-only and computed on every access, so changing it means changing the
        /// USER_MengeArtColli field. When there is no usable value it returns
        /// (ArtikelMengenart)(-1), which callers compare against.
        /// </summary>
        public ArtikelMengenart ColliMengeArt
        {
            get
            {
                // Both guards run before the indexer, so indexing only happens for an entry that
                // Contains has reported.
                if (UserDefinedFields == null) return (ArtikelMengenart)(-1);
                if (!UserDefinedFields.Contains("USER_MengeArtColli")) return (ArtikelMengenart)(-1);
                // GetValue is called twice, once for HasValue and once for Value. An entry that
                // exists but holds no value also falls back to (ArtikelMengenart)(-1).
                return UserDefinedFields["USER_MengeArtColli"].GetValue<ArtikelMengenart>().HasValue ? UserDefinedFields["USER_MengeArtColli"].GetValue<ArtikelMengenart>().Value : ((ArtikelMengenart)(-1));
            }
        }


        /// <summary>
        /// The child lists start empty, not null, so a new item can be enumerated or appended to at
        /// once. A setter can still replace a list with null.
        /// </summary>
        public List<ArtikelVariantItem> Varianten { get; set; } = new List<ArtikelVariantItem>();
        public List<ArtikelStuecklisteItem> Stueckliste { get; set; } = new List<ArtikelStuecklisteItem>();
        public List<ArtikelBezeichnungItem> Bezeichnungen { get; set; } = new List<ArtikelBezeichnungItem>();
    }
}
