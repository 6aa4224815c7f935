/*
 * Extension methods that fill a DispostapelPositionenItem in place, step by step, and save nothing
 * themselves. SetArtikel copies article and variant data and then resolves the supplier.
 * SetLieferant pulls currency, tax and purchasing data from the supplier account and from the
 * article-supplier record. SetMengeBasis derives the order quantity, QueryEinzelpreis looks up the
 * purchase price, and CalculateBetrag turns price and quantity into totals. The order matters:
 * each step reads fields that the one before it wrote, such as Artikelnummer, the EK unit fields,
 * Menge and Preiseinheit.
 */
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Integration.Telrirel.Properties;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;
using Mathematic = belnetor.Shared.FromSage.Mathematic;

namespace belnetor.Sage100.Integration.Telrirel.Dispostapel
{
    /// <summary>
    /// Extentions für DispostapelPositionenItem
    /// </summary>
    public static class DispoStapelPositionExt
    {
        /// <summary>
        /// Variante zuweisen - denormalisierte Felder müssen geholt werden. Dabei wird auch der Hauptlieferant genutzt.
        /// </summary>
        /// <param name="item">DispostapelPositionenItem</param>
        /// <param name="man">Mandant</param>
        /// <param name="stapel">DispoStapel</param>
        /// <param name="lieferant"></param>
        /// <param name="artikel">Artikelnummer.</param>
        /// <param name="auspraegungId">VariantenId.</param>
        public static void SetArtikel(this DispostapelPositionenItem item, Mandant man, DispostapelItem stapel, string lieferant, string artikel, int auspraegungId)
        {
            // Delegates with validateLieferant false, so a blank or blocked supplier raises no
            // exception on this path.
            SetArtikel(item, man, stapel, lieferant, artikel, auspraegungId, false);
        }


        /// <summary>
        /// Variante zuweisen - denormalisierte Felder müssen geholt werden. Dabei wird auch der Hauptlieferant genutzt.
        /// </summary>
        /// <param name="item">DispostapelPositionenItem</param>
        /// <param name="man">Mandant</param>
        /// <param name="stapel">DispoStapel</param>
        /// <param name="lieferant"></param>
        /// <param name="artikel">Artikelnummer.</param>
        /// <param name="auspraegungId">VariantenId.</param>
        public static void SetArtikel(this DispostapelPositionenItem item, Mandant man, DispostapelItem stapel, string lieferant, string artikel, int auspraegungId, bool validateLieferant)
        {
            // A null article from the lookup throws ArgumentException naming the article number,
            // and so does a variant id that is not found in itArt.Varianten on the next line.
            ArtikelItem itArt = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, true) ?? throw new ArgumentException("Artikel '" + artikel + "' " + Resources.ErrInitFailed);
            //Artikel und Variante zuweisen
            ArtikelVariantItem itArtVar = itArt.Varianten.Find(v => v.AuspraegungID == auspraegungId) ?? throw new ArgumentException($"Artikel '{artikel}' AuspraegungId '{auspraegungId}'. {Resources.ErrInitFailed}");
            // Copies article data first, which also presets Lieferant from the variant;
            // SetLieferant below overwrites that with the value resolved here.
            item.SetArtikel(stapel, itArt, itArtVar);
            //Lieferant muss noch geholt werden
            if (string.IsNullOrWhiteSpace(lieferant))
                lieferant = itArtVar.Hauptlieferant;
            // Must run after the variant data is set, because the ArtikelLieferant lookup and the
            // Langtext query read Artikelnummer, AuspraegungID and MengeBasis fields from the
            // item.
            item.SetLieferant(man, lieferant, validateLieferant);
        }

        /// <summary>
        /// Artikel in Dispoposition übernehmen und Mengeneinheiten initialisieren
        /// </summary>
        /// <param name="item"></param>
        /// <param name="stapel"></param>
        /// <param name="artItem"></param>
        /// <param name="artVariant"></param>
        public static void SetArtikel(this DispostapelPositionenItem item, DispostapelItem stapel, ArtikelItem artItem, ArtikelVariantItem artVariant)
        {
            // The EK unit starts equal to the base unit with factor 1; SetLieferant replaces these
            // values when an article-supplier record exists.
            decimal umrechnung = 1;
            item.Stapelkennung = stapel.Stapelkennung;
            item.Artikelnummer = artItem.Artikelnummer;
            item.AuspraegungID = artVariant.AuspraegungID;
            item.Wiederbeschaffungszeit = artVariant.Wiederbeschaffungszeit;
            item.MengeBasisEinheit = artItem.Basismengeneinheit;
            item.MengeBasisNKS = artItem.DezimalstellenBasis;
            item.Dimensionstext = artItem.Dimensionstext;
            item.Steuerklasse = artItem.Steuerklasse;
            // Preiseinheit 1 is only a start value; SetLieferant and QueryEinzelpreis may
            // overwrite it.
            item.Preiseinheit = 1;
            item.Bezeichnung1 = artItem.Bezeichnung1;
            item.Bezeichnung2 = artItem.Bezeichnung2;

            item.MengeEKUmrechnung = umrechnung;
            item.MengeEKEinheit = item.MengeBasisEinheit;
            item.MengeEKNKS = item.MengeBasisNKS;
            // A non-blank Hauptlieferant wins; otherwise LetzterLieferant is taken even if it is
            // blank too.
            item.Lieferant = !string.IsNullOrWhiteSpace(artVariant.Hauptlieferant) ? artVariant.Hauptlieferant : artVariant.LetzterLieferant;
            item.Erloescode = artItem.Erloescode;
            item.Kostenstelle = artItem.Kostenstelle;
            item.Kostentraeger = artItem.Kostentraeger;
        }

        /// <summary>
        /// Lieferant zuweisen.
        /// </summary>
        /// <param name="item">DispostapelPositionenItem</param>
        /// <param name="man">Mandant</param>
        /// <param name="lieferant">Kreditorenlieferant</param>
        public static void SetLieferant(this DispostapelPositionenItem item, Mandant man, string lieferant)
        {
            SetLieferant(item, man, lieferant, false);
        }

        /// <summary>
        /// Lieferant zuweisen.
        /// </summary>
        /// <param name="item">DispostapelPositionenItem</param>
        /// <param name="man">Mandant</param>
        /// <param name="lieferant">Kreditorenlieferant</param>
        /// <param name="validateLieferant">Blockt bzw. wirft schon die frühzeitige Sage Exceptgion, wenn der Lieferant gesperrt ist. Dann bleibt auch ggf. der Default Einzelpreis in der Position erhalten.</param>
        public static void SetLieferant(this DispostapelPositionenItem item, Mandant man, string lieferant, bool validateLieferant)
        {
            decimal umrechnung = 1;
            item.Lieferant = lieferant;

            // The account is fetched before validation so the blocked check can use it; with
            // validation off, a blank or unknown supplier just skips the account block below.
            KontokorrentItem kk = man.MainDevice.Entities.Kontokorrent.GetItem(item.Lieferant, man.Id);
            if (validateLieferant)
            {
                // Under validation a blank supplier throws OfficeLineException, while an unknown
                // one (kk null) passes and only a found, blocked account throws.
                if (string.IsNullOrWhiteSpace(lieferant))
                    throw new OfficeLineException($"Für Artikel {item.ArtikelnummerValue} (Variante {item.AuspraegungIDValue}) kein Lieferant hinterlegt.");

                if (kk != null && kk.IstGesperrt)
                    throw new OfficeLineException("Lieferant '" + item.Lieferant + "' ist gesperrt");
            }
            // When no account is found, WKz, tax and language fields are not reset, so values from
            // an earlier assignment stay on the item.
            if (kk != null)
            {
                item.WKz = kk.WKz;
                item.EinzelpreisNks = man.WaehrungsManager.GetWaehrung(item.WKz).Nachkommastellen;
                item.ErloescodeLieferant = kk.Erloescode;
                AdressenItem adItem = man.MainDevice.Entities.Adressen.GetItem(kk.Adresse.GetValueOrDefault(), man.Id);
                // Language "D" is the fallback when the address is missing; this Sprache later
                // selects the Langtext.
                item.Sprache = adItem != null ? adItem.Sprache : "D";
                item.EULand = kk.EULand;
                item.EUUStID = kk.EUUStID;
                item.Besteuerung = kk.Besteuerung;
            }

            // A missing AuspraegungID is passed as 0 for the record lookup.
            ArtikelLieferantItem artLief = man.MainDevice.Entities.ArtikelLieferant.GetItem(item.Lieferant, item.Artikelnummer, man.Id, item.AuspraegungID.GetValueOrDefault());
            if (artLief != null)
            {
                item.Referenzbezeichnung1 = artLief.Bezeichnung1;
                item.Referenzbezeichnung2 = artLief.Bezeichnung2;
                item.Einzelpreis = artLief.Einzelpreis;
                item.Preiseinheit = artLief.PreiseinheitEK;
                item.Wiederbeschaffungszeit = artLief.Wiederbeschaffungszeit;
                item.Rabatt = artLief.Rabattsatz;
                item.MengeEKEinheit = artLief.Einkaufsmengeneinheit;
                // These EK unit fields feed the MengenCalculator in SetMengeBasis, so SetLieferant
                // must run before it.
                item.MengeEKUmrechnung = artLief.UmrechnungsfaktorEK;
                item.MengeEKNKS = artLief.DezimalstellenEK;
                item.MengeEKGebinde = artLief.UmrechnungsfaktorVPEK;
                item.MengeEKMindest = artLief.Mindestbestellmenge;
                item.Bestellnummer = artLief.Bestellnummer;
            }
            else
            {
                //Defauls wenn keine Artikellieferant
                item.MengeEKUmrechnung = umrechnung;
                item.MengeEKEinheit = item.MengeBasisEinheit;
                item.MengeEKNKS = item.MengeBasisNKS;

                // All purchasing fields are cleared so nothing from a previously assigned supplier
                // remains; with Einzelpreis null, CalculateBetrag yields 0 unless QueryEinzelpreis
                // fills a price.
                item.Referenzbezeichnung1 = null;
                item.Referenzbezeichnung2 = null;
                item.Einzelpreis = null;
                item.Preiseinheit = null;
                item.Wiederbeschaffungszeit = null;
                item.Rabatt = null;
                item.MengeEKGebinde = null;
                item.MengeEKMindest = null;
                item.Bestellnummer = null;
            }
            // readuncommitted keeps the query from waiting on locks held by other transactions; it
            // runs even when no account was found, using whatever Sprache is left on the item.
            string sqlQuery = "select Langtext from ELBELORArtikelBezeichnung with (readuncommitted) where Mandant = @manId and Artikelnummer = @artikelnummer and Sprache = @sprache";
            item.Langtext = man.MainDevice.ExecuteScalar<string>(sqlQuery, new { manId = man.Id, artikelnummer = item.ArtikelnummerValue, sprache = item.SpracheValue });
        }

        /// <summary>
        /// Menge Basis einsetzen und damit Menge und MengeBasis justieren. 
        /// </summary>
        /// <param name="item">DispostapelPositionenItem</param>
        /// <param name="mengeBasis">Menge in Basiseinheit.</param>
        public static void SetMengeBasis(this DispostapelPositionenItem item, DispostapelItem stapel, decimal mengeBasis)
        {
            // The calculator takes the unit fields as they are at this moment, so SetArtikel and
            // SetLieferant must have run; EK changes made after this line are not seen.
            var calc = new MengenCalculator(item.MengeBasisEinheit, item.MengeBasisNKS, item.MengeEKEinheit, item.MengeEKUmrechnung, item.MengeEKNKS);
            item.MengeBasis = mengeBasis;
            //Menge bekommt per Default die Basiseinheit und von dieser ausgehend rechnet man auch die Menge EK
            //auf Basis der Kennung.
            item.Menge = calc.GetMenge(mengeBasis, ArtikelMengenart.AK_mengeneinheit, false);
            //beachte die 'Mindestbestellmenge', wenn an Position gespeichert
            if (stapel.Mindestbestellmenge && item.MengeEKMindest > item.Menge)
                item.Menge = item.MengeEKMindest;
            //beachte 'Gebindefaktor', wenn an Position gespeichert
            if (stapel.Gebindefaktor && item.MengeEKGebinde.GetValueOrDefault() != 0)
            {
                // Runs after the minimum check, so a raised minimum is also fitted to the package
                // size; a null or 0 Gebinde skips this block entirely.
                decimal dispomenge = Mathematic.RoundToUnit(item.Menge.GetValueOrDefault(), item.MengeEKGebinde.GetValueOrDefault());
                // A rounded value below Menge gets one more Gebinde added, so the result reaches
                // Menge as long as RoundToUnit stays within one Gebinde of it; e.g. Menge 23 with
                // Gebinde 10 rounded to 20 becomes 30.
                if (dispomenge < item.Menge)
                {
                    dispomenge = dispomenge + item.MengeEKGebinde.GetValueOrDefault();
                }
                item.Menge = dispomenge;
            }
            //und die Menge Basis nachführen.
            item.MengeBasis = calc.GetMengeBasis(item.Menge.GetValueOrDefault(), ArtikelMengenart.AK_mengeneinheit, false);
        }

        /// <summary>
        /// Einzelpreis anhand der aktuellen Lieferanten, WKz im Mandanten ermitteln.
        /// </summary>
        /// <param name="item">DispostapelPositionenItem</param>
        public static void QueryEinzelpreis(this DispostapelPositionenItem item, Mandant man)
        {
            // The zero defaults only serve as ref arguments; when GetEKEinzelpreis returns false,
            // the price, discount and Preiseinheit from SetLieferant stay as they are.
            decimal preis = 0.0M;
            decimal rabatt = 0.0M;
            int preiseinheit = 0;

            // The current Menge is passed to the lookup, so SetMengeBasis has to run first for the
            // price to match the final quantity.
            if (Renlarex.OfficeLine.Wawi.Basic.Preise.GetEKEinzelpreis(man, item.Artikelnummer, item.AuspraegungID.GetValueOrDefault(), item.Lieferant, item.Menge.GetValueOrDefault(), ref preis, ref rabatt, ref preiseinheit))
            {
                item.Einzelpreis = preis;
                item.Rabatt = rabatt;
                item.Preiseinheit = preiseinheit;
            }
        }

        /// <summary>
        /// Gesamtpreis über Einzelpreis * Menge
        /// </summary>
        /// <param name="Item">DispostapelPositionenItem</param>
        public static void CalculateBetrag(this DispostapelPositionenItem Item, Mandant man)
        {
            Waehrung weng = man.WaehrungsManager.GetWaehrung(Item.WKz);
            // The divisor is 10 to the power of Preiseinheit minus 1, with 0 or null giving 1;
            // e.g. Einzelpreis 12.50, Menge 40 and Preiseinheit 3 give 500 / 100 = 5.00.
            double zehner = Item.Preiseinheit.GetValueOrDefault() == 0 ? 1 : Math.Pow(10, (Item.Preiseinheit.GetValueOrDefault() - 1));
            // Rounded with the rules of the position's currency, taken from WKz set in
            // SetLieferant.
            decimal gesPreis = weng.Round(Decimal.Divide(Item.Einzelpreis.GetValueOrDefault() * Item.Menge.GetValueOrDefault(), (decimal)zehner));
            Item.Gesamtpreis = gesPreis;
            Item.GesamtpreisIntern = gesPreis;
            // Only GesamtpreisIntern gets the discount, while Gesamtpreis stays the undiscounted
            // amount; e.g. 5.00 with Rabatt 10 gives a discount of 0.50 and 4.50 intern, and a
            // null or non-positive Rabatt leaves both equal.
            if (Item.Rabatt > new decimal(0.0))
            {
                decimal tuWasMitDemRabatt = weng.Round(Decimal.Divide(gesPreis * Item.Rabatt.GetValueOrDefault(), new decimal(100)));
                gesPreis -= tuWasMitDemRabatt;
                Item.GesamtpreisIntern = gesPreis;
            }
        }
    }
}
