/*
 * Extension methods on document positions (BelegPosition) and documents (Beleg) that work out
 * quantity figures, load the position's article and keep condition data in the GARRITIXProperties
 * or GarritixProperties bags under fixed "belnetor..." keys. GetKonditionen and GetPreisherkunft
 * create an empty entry on first access and never return null. SetStaffelKonditionen takes the
 * tier conditions already stored on the position and picks the highest tier for price and for
 * discount. It then applies the matching article entry, or restores the values that
 * TrySetEinzelPreis and TrySetRabatt saved in the USER_KondOriginal* fields, and recalculates the
 * position with a marker flag set. Condition dates come from the delivery date or the document
 * date, depending on a user field.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Konditionen.Entities;
using belnetor.Sage100.Wawi.Konditionen.Preisherkunft;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.Konditionen.Properties;
using ArtikelMengenart = Renlarex.OfficeLine.Data.Entities.ArtikelMengenart;
using MengenartFromSage = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.Konditionen.Extensions
{
    public static class BelegExtensions
    {
        /// <summary>
        /// Base quantity held by one pallet. The result is cached in GARRITIXProperties; zero is treated
        /// as "not yet known" and is worked out again on every call.
        /// </summary>
        public static decimal MengeBasisProPalette(this BelegPosition pos, Mandant man)
        {
            // Starts at zero, so every early return also writes 0 into the cache in the finally
            // block, and the next call tries again.
            decimal mengeBasisProPalette = 0;

            // ExistParameter is checked first so that a position without the cached value is not
            // read from DecimalValues.
            if (pos.GARRITIXProperties.ExistParameter("belnetorMengeBasisProPalette"))
                mengeBasisProPalette = pos.GARRITIXProperties.DecimalValues["belnetorMengeBasisProPalette"];

            if (mengeBasisProPalette != 0)
                return mengeBasisProPalette;

            //try speichert am ende das ergebnis wieder real auf der pos so das beim nächsten mal nicht mehr alles neu ermittelt werden muss
            try
            {
                // ArtikelItem returns null for position types other than article and condition
                // article, so those positions get 0 here.
                var artikel = pos.ArtikelItem(man);
                if (artikel == null)
                    return mengeBasisProPalette;

                // Without the conversion factor field the result stays 0, and the finally block
                // still stores that 0.
                if (!artikel.UserDefinedFields.Contains("USER_VPVKUmrechnung"))
                {
                    return mengeBasisProPalette;
                }

                var umrechnungsfaktorPalette = ConversionHelper.ToDecimal(artikel.UserDefinedFields["USER_VPVKUmrechnung"].Value);
                // Enum.Parse reads the text of USER_MengeartHandelseinheit as a MengenartFromSage
                // member name or number and throws when it matches none; the exception passes on
                // to the caller after the finally block has stored 0.
                var unitTypePackaging = (MengenartFromSage)Enum.Parse(typeof(MengenartFromSage), ConversionHelper.ToString(artikel.UserDefinedFields["USER_MengeartHandelseinheit"].Value));

                // The factor is expressed in the packaging unit type, and the position's quantity
                // calculator turns it into a base quantity per pallet.
                mengeBasisProPalette = pos.GetMengenCalculator().GetMengeBasis(umrechnungsfaktorPalette,
                    unitTypePackaging);
                return mengeBasisProPalette;
            }
            finally
            {
                // Runs on every return and on exceptions, so the cached entry holds either the
                // computed value or 0.
                pos.GARRITIXProperties.DecimalValues["belnetorMengeBasisProPalette"] = mengeBasisProPalette;
            }
        }

        /// <summary>
        /// Any exception, including a parse failure inside MengeBasisProPalette, yields 0. The
        /// result is not rounded: a base quantity of 240 at 48 per pallet gives 5, and 100 gives
        /// about 2.083.
        /// </summary>
        public static decimal AnzahlPaletten(this BelegPosition pos, Mandant man)
        {
            try
            {
                var mengeBasisProPalette = pos.MengeBasisProPalette(man);
                // Zero means the pallet size is unknown; returning here avoids a division by zero.
                if (mengeBasisProPalette == decimal.Zero)
                    return decimal.Zero;

                return pos.MengeBasis / mengeBasisProPalette;
            }
            catch (Exception)
            {
                return decimal.Zero;
            }
        }

        public static decimal VerkaufsMenge(this BelegPosition pos)
        {
            // For trade-unit positions Menge is already in the trade unit; in every other case the
            // base quantity is converted.
            if (pos.Mengenart == ArtikelMengenart.Handel)
                return pos.Menge;

            return pos.GetMengenCalculator().GetMenge(pos.MengeBasis, MengenartFromSage.Handel);
        }

        public static decimal VerpackungsMenge(this BelegPosition pos)
        {
            // Always converts from the base quantity, whatever unit the position was entered in.
            return pos.GetMengenCalculator().GetMenge(pos.MengeBasis, MengenartFromSage.Verpackung);
        }

        public static ArtikelItem ArtikelItem(this BelegPosition pos, Mandant man)
        {
            // Only article and condition-article positions refer to an article record; every other
            // type gets null.
            if (pos.Positionstyp != Positionstyp.Artikel && pos.Positionstyp != Positionstyp.KonditionsArtikel)
                return null;

            // Loads the article through the client's main device, using its real connection and
            // current transaction.
            var artikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, pos.Artikelnummer, true);

            return artikel;
        }

        public static List<KonditionItem> StaffelKonditionen(this BelegPosition pos)
        {
            // On first access an empty list is created and stored, so later Add and Clear calls on
            // the returned list change the stored list.
            if (!pos.GARRITIXProperties.ExistParameter("belnetorStaffelKonditionen"))
            {
                var lis = new List<KonditionItem>();
                pos.GARRITIXProperties.ObjectValues["belnetorStaffelKonditionen"] = lis;
                return lis;
            }

            // The as-cast yields null if the entry holds some other type.
            return pos.GARRITIXProperties.ObjectValues["belnetorStaffelKonditionen"] as List<KonditionItem>;
        }

        public static KonditionItem StaffelKonditionEinzelpreis(this BelegPosition pos)
        {
            // Of the tier-price conditions, the one with the highest StaffelMenge wins, with a
            // null tier quantity counted as 0. From tiers 10, 50 and null, the 50 tier is chosen;
            // with no tier-price condition the result is null.
            return pos.StaffelKonditionen().Where(k => k.KonditionTyp == Constants.KonditionTyp.StaffelPreis).OrderByDescending(k => k.StaffelMenge ?? 0).FirstOrDefault();
        }

        public static KonditionItem StaffelKonditionRabatt(this BelegPosition pos)
        {
            // Same selection as for the tier price, restricted to tier-discount conditions.
            return pos.StaffelKonditionen().Where(k => k.KonditionTyp == Constants.KonditionTyp.StaffelRabatt).OrderByDescending(k => k.StaffelMenge ?? 0).FirstOrDefault();
        }

        public static string ArtikelgruppeKey(this BelegPosition pos)
        {
            // Joins the three group levels with colons, for example "10:20:30"; an empty level
            // leaves an empty segment, as in "10::30".
            return pos.Hauptartikelgruppe + ":" + pos.Vaterartikelgruppe + ":" + pos.Artikelgruppe;
        }

        public static bool IsKonditionGroupTextPosition(this BelegPosition pos)
        {
            return pos.IsKonditionGroupTextKopf() || pos.IsKonditionGroupTextFuss();
        }

        public static bool IsKonditionGroupTextKopf(this BelegPosition pos)
        {
            // Only long-text comment positions can be group header or footer markers, and they are
            // recognised by a caption prefix taken from the resources.
            if (pos.Positionstyp != Positionstyp.KommentarLangtext)
                return false;

            return pos.Langtext.StartsWith(Resources.KondCaptionGroupKopf);
        }

        public static bool IsKonditionGroupTextFuss(this BelegPosition pos)
        {
            if (pos.Positionstyp != Positionstyp.KommentarLangtext)
                return false;

            return pos.Langtext.StartsWith(Resources.KondCaptionGroupFuss);
        }

        public static bool HasKonditionen(this BelegPosition pos)
        {
            // Checks only whether the key exists, not whether the stored list has entries.
            return pos.GARRITIXProperties.ExistParameter("belnetorKonditionen");
        }



        public static bool HasKonditionen(this Beleg beleg)
        {
            return beleg.GarritixProperties.ExistParameter("belnetorKonditionen");
        }

        public static void SetKonditionen(this Beleg beleg, KonditionList konditions)
        {
            beleg.GarritixProperties.ObjectValues["belnetorKonditionen"] = konditions;
        }

        public static void SetKonditionen(this BelegPosition pos, KonditionList konditions)
        {
            pos.GARRITIXProperties.ObjectValues["belnetorKonditionen"] = konditions;
        }

        public static KonditionList GetKonditionen(this BelegPosition pos)
        {
            // Storing an empty list first means HasKonditionen returns true after the first
            // GetKonditionen call.
            if (!pos.HasKonditionen())
                pos.SetKonditionen(new KonditionList());

            var konditions = pos.GARRITIXProperties.ObjectValues["belnetorKonditionen"] as KonditionList;
            // If the entry holds another type, a fresh list is returned that is not stored, so
            // additions to it are not kept on the position.
            if (konditions == null)
                konditions = new KonditionList();

            return konditions;
        }

        public static bool HasVerdeckteKonditionen(this BelegPosition pos)
        {
            // The HasKonditionen check comes first so that this query does not create an empty
            // entry through GetKonditionen.
            if (!pos.HasKonditionen())
                return false;

            // A condition with no KonditionTyp is compared as the type's default value.
            return pos.GetKonditionen().Any(p => p.KonditionTyp.GetValueOrDefault() == Constants.KonditionTyp.Verdeckt);
        }

        public static KonditionList GetKonditionen(this Beleg beleg)
        {
            // Same create-on-first-access rule as the position version, applied to the document's
            // own bag.
            if (!beleg.HasKonditionen())
                beleg.SetKonditionen(new KonditionList());

            var konditions = beleg.GarritixProperties.ObjectValues["belnetorKonditionen"] as KonditionList;
            if (konditions == null)
                konditions = new KonditionList();

            return konditions;
        }

        /// <summary>
        /// Skipped entirely while the IntegerValues flag "belnetorStaffelKonditionenIgnoreRecalc" is
        /// non-zero, so a caller can freeze the current tier prices and discounts across
        /// recalculations.
        /// </summary>
        internal static void SetStaffelKonditionen(this BelegPosition pos)
        {
            // The flag is stored as an integer and read as a boolean, so any non-zero value stops
            // the method.
            if (pos.GARRITIXProperties.ExistParameter("belnetorStaffelKonditionenIgnoreRecalc") &&
                ConversionHelper.ToBoolean(pos.GARRITIXProperties.IntegerValues["belnetorStaffelKonditionenIgnoreRecalc"]))
                return;

            // Both tier picks are read before Clear empties the list, and the chosen items are
            // added back below only when they actually apply.
            var katalogkondRabatt = pos.StaffelKonditionRabatt();
            var katalogkondPreis = pos.StaffelKonditionEinzelpreis();
            pos.StaffelKonditionen().Clear();


            // Stays true unless a tier price is applied, and while true the original price saved
            // in USER_KondOriginalPreis is restored.
            var rabattUsed = true;
            // First throws when no article entry matches. Each entry field is a wildcard pattern,
            // and an empty field is replaced by the position's own value, so only filled fields
            // narrow the match on main group, parent group, group and article number.
            if (katalogkondPreis != null)
            {
                // wir holen uns die stafkond der Artikelgruppe des Belegs
                var artGrpKond = katalogkondPreis.KonditionArtikelList.First(ka => new Wildcard(String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Hauptartikelgruppe)) ? pos.Hauptartikelgruppe : ConversionHelper.ToString(ka.Hauptartikelgruppe)).IsMatch(pos.Hauptartikelgruppe)
                    && new Wildcard(String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Vaterartikelgruppe)) ? pos.Vaterartikelgruppe : ConversionHelper.ToString(ka.Vaterartikelgruppe)).IsMatch(pos.Vaterartikelgruppe)
                    && new Wildcard(String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Artikelgruppe)) ? pos.Artikelgruppe : ConversionHelper.ToString(ka.Artikelgruppe)).IsMatch(pos.Artikelgruppe)
                    && new Wildcard(String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Artikelnummer)) ? pos.Artikelnummer : ConversionHelper.ToString(ka.Artikelnummer)).IsMatch(pos.Artikelnummer));

                // The tier price is taken only when the matching entry has one; the position is
                // then flagged as a manual price and the condition is kept in the tier list.
                if (artGrpKond.StaffelPreis.HasValue)
                {
                    pos.Einzelpreis = artGrpKond.StaffelPreis.GetValueOrDefault();
                    pos.IstEinzelpreisManuell = true;
                    pos.StaffelKonditionen().Add(katalogkondPreis);
                    rabattUsed = false;
                }
            }
            // Restores the saved original price whenever no tier price was applied, which includes
            // a matching entry without a StaffelPreis.
            if (rabattUsed)
                if (pos.Einzelpreis != ConversionHelper.ToDecimal(pos.UserProperties["USER_KondOriginalPreis"].Value))
                    pos.Einzelpreis = ConversionHelper.ToDecimal(pos.UserProperties["USER_KondOriginalPreis"].Value);


            var preisUsed = true;
            if (katalogkondRabatt != null)
            {
                // The matching entry is found by the same wildcard rules as for the tier price,
                // and First throws here as well when nothing matches.
                var artGrpKond = katalogkondRabatt.KonditionArtikelList.First(ka => new Wildcard(String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Hauptartikelgruppe)) ? pos.Hauptartikelgruppe : ConversionHelper.ToString(ka.Hauptartikelgruppe)).IsMatch(pos.Hauptartikelgruppe)
                && new Wildcard(String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Vaterartikelgruppe)) ? pos.Vaterartikelgruppe : ConversionHelper.ToString(ka.Vaterartikelgruppe)).IsMatch(pos.Vaterartikelgruppe)
                && new Wildcard(String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Artikelgruppe)) ? pos.Artikelgruppe : ConversionHelper.ToString(ka.Artikelgruppe)).IsMatch(pos.Artikelgruppe)
                && new Wildcard(String.IsNullOrWhiteSpace(ConversionHelper.ToString(ka.Artikelnummer)) ? pos.Artikelnummer : ConversionHelper.ToString(ka.Artikelnummer)).IsMatch(pos.Artikelnummer));
                // The tier discount also sets the manual-price flag and puts the discount
                // condition back into the tier list.
                if (artGrpKond.StaffelRabatt.HasValue)
                {
                    pos.Rabatt = artGrpKond.StaffelRabatt.GetValueOrDefault();
                    pos.IstEinzelpreisManuell = true;
                    pos.StaffelKonditionen().Add(katalogkondRabatt);
                    preisUsed = false;
                }
            }
            // Without an applied tier discount the original discount from USER_KondOriginalRabatt
            // is restored.
            if (preisUsed)
                if (pos.Rabatt != ConversionHelper.ToDecimal(pos.UserProperties["USER_KondOriginalRabatt"].Value))
                    pos.Rabatt = ConversionHelper.ToDecimal(pos.UserProperties["USER_KondOriginalRabatt"].Value);


            // The saved manual-price flag is restored only when neither tier condition was found
            // at all; if one was found but not applied, the flag keeps its current value.
            if (katalogkondPreis == null && katalogkondRabatt == null)
                if (pos.IstEinzelpreisManuell != ConversionHelper.ToBoolean(pos.UserProperties["USER_KondOriginalPreisManuell"].Value))
                    pos.IstEinzelpreisManuell = ConversionHelper.ToBoolean(pos.UserProperties["USER_KondOriginalPreisManuell"].Value);



            //die pos wurde nur umgestellt. das neuberechnen darf nicht auf "normal" gevetkovtrt werden, weil sonst 
            //werden die felder aktualisiert für Prieislistennummer etc, das soll erst passieren wenn der user im catalog ist 
            pos.GARRITIXProperties.IntegerValues["belnetorStaffelKonditionenCalculate"] = -1;
            pos.Calculate();
            // Cleared after Calculate so that later recalculations of this position run without
            // the marker.
            pos.GARRITIXProperties.IntegerValues["belnetorStaffelKonditionenCalculate"] = 0;
        }

        public static bool HasPreisherkunft(this Beleg beleg)
        {
            return beleg.GarritixProperties.ExistParameter("belnetorKonditionenPreisherkunft");
        }

        public static bool HasPreisherkunft(this BelegPosition pos)
        {
            return pos.GARRITIXProperties.ExistParameter("belnetorKonditionenPreisherkunft");
        }

        public static void SetPreisherkunft(this Beleg beleg, PreisherkunftErfassung preisherkunft)
        {
            beleg.GarritixProperties.ObjectValues["belnetorKonditionenPreisherkunft"] = preisherkunft;
        }

        public static void SetPreisherkunft(this BelegPosition pos, PreisherkunftErfassung preisherkunft)
        {
            pos.GARRITIXProperties.ObjectValues["belnetorKonditionenPreisherkunft"] = preisherkunft;
        }

        public static PreisherkunftErfassung GetPreisherkunft(this Beleg beleg)
        {
            if (!beleg.HasPreisherkunft())
                beleg.GarritixProperties.ObjectValues["belnetorKonditionenPreisherkunft"] = new PreisherkunftErfassung();

            var preisherkunft = beleg.GarritixProperties.ObjectValues["belnetorKonditionenPreisherkunft"]
                as PreisherkunftErfassung;
            if (preisherkunft == null)
                preisherkunft = new PreisherkunftErfassung();

            return preisherkunft;
        }

        public static PreisherkunftErfassung GetPreisherkunft(this BelegPosition pos)
        {
            if (!pos.HasPreisherkunft())
                pos.GARRITIXProperties.ObjectValues["belnetorKonditionenPreisherkunft"] = new PreisherkunftErfassung();

            var preisherkunft = pos.GARRITIXProperties.ObjectValues["belnetorKonditionenPreisherkunft"]
                as PreisherkunftErfassung;
            if (preisherkunft == null)
                preisherkunft = new PreisherkunftErfassung();

            return preisherkunft;
        }

        /// <summary>
        /// Returns the id of the price list that the article's sales price comes from, or 0 when
        /// the price lookup reports failure.
        /// </summary>
        private static int GetPreisListeId(this BelegPosition belPos, Mandant man)
        {
            //für staffelpreise/konditionen wird hier die id der Preisliste des Artikels zurückgegeben ggf in Handel Verpackung oder Basis
            ArtikelMengenart teMengeart = ArtikelMengenart.Basis;
            // The sales packaging unit takes precedence over the trade unit, and the base unit is
            // used when neither unit name is set.
            if (!string.IsNullOrWhiteSpace(belPos.VKVerpackungsMengeneinheit))
                teMengeart = ArtikelMengenart.Verpackung;
            else if (!string.IsNullOrWhiteSpace(belPos.HandelMengeneinheit))
                teMengeart = ArtikelMengenart.Handel;


            var menge = belPos.Menge;
            // The quantity is converted only when the position was entered in a different unit.
            // The cast between the two enum types goes by numeric value.
            if (belPos.Mengenart != teMengeart)
            {
                menge = belPos.GetMengenCalculator().GetMenge(belPos.MengeBasis, (MengenartFromSage)teMengeart);
            }


            decimal preis = 0;
            int preislisteId = 0;
            var w = belPos.Parent.Wkz;
            var q = false;
            var nch = belPos.Parent.Waehrung.Nachkommastellen;
                 // The absolute quantity is passed, so negative quantities are priced like
                 // positive ones. The price, currency, flag and decimal-place arguments are ref
                 // variables that are filled by the call and then discarded.
                 return (Preise.GetVKEinzelpreis(man, belPos.Artikelnummer, belPos.AuspraegungsHandle, belPos.Parent.A0Konto, belPos.Parent.Belegdatum, Math.Abs(menge), ref preis, ref preislisteId, ref w, false, ref q, ref nch)) ? preislisteId : 0;

      
           
        }

        /// <summary>
        /// gibt anhand der ersten pos den wert ob konditionen nicht gelten sollen zurück.<br/>
        /// </summary>
        internal static bool IstKonditionUnterdruecken(this BelegPosition belPos, Mandant man)
        {
            // Diese Logik ist nur so kompliziert weil die USER_KonditionUnterdruecken im Belegkopf im FrmBelegPosition aktuell auf der Oberfläche angezeigt 
            // und dann die Pos-Eigenschaft neu gesetzt wird. Direkt aus dem Grid kommt der USER_KonditionUnterdruecken, so dass der 
            // die CascadeCalculation links läuft. Das ist inkonsistent, darum hier dieser umweg.

            if (belPos.UserProperties["USER_KonditionUnterdruecken"].Value == null)
            {
                // Runs only while the user field is still null; the result is written into that
                // field, so later calls read the stored value instead of querying again.
                var plid = belPos.GetPreisListeId(man);
                // Without a price list there is nothing to read the flag from, so conditions stay
                // active (false).
                if (plid == 0)
                    belPos.UserProperties["USER_KonditionUnterdruecken"].Value = false;
                else
                    belPos.UserProperties["USER_KonditionUnterdruecken"].Value = man.MainDevice.ExecuteScalar<bool>("select USER_KonditionUnterdruecken from ELBELORPreislisten with (readuncommitted) where Mandant = @manId and ID = @pl", new { manId = man.Id, pl = plid });

            }

            // Any value set in the user field, from the grid or from the lookup above, is
            // converted to a boolean here.
            return ConversionHelper.ToBoolean(belPos.UserProperties["USER_KonditionUnterdruecken"].Value);
        }

        internal static void ResetKonditionenUserFields(this BelegPosition pos)
        {
            // Clears both the rate and the amount, each set to 0.
            pos.UserProperties["USER_KonditionenSatz"].Value = 0;
            pos.UserProperties["USER_KonditionenBetrag"].Value = 0;
        }

        /// <summary>
        /// Artikelspezifische Kondition
        /// </summary>
        internal static DateTime GetKonditionenDatum(this BelegPosition pos)
        {
            // The delivery date is used only when the document's USER_IstPreisbasisLiefertermin is
            // set, and an invalid date falls back to the document date.
            var konditionenDatum = ConversionHelper.ToBoolean(pos.Parent.UserProperties["USER_IstPreisbasisLiefertermin"].Value) ? pos.Liefertermin : pos.Parent.Belegdatum;
            if (!DateTimeHelper.IsValidDate(konditionenDatum))
                konditionenDatum = pos.Parent.Belegdatum;
            return konditionenDatum;
        }

        /// <summary>
        /// Beleg-Spezifische Kondition
        /// </summary>
        internal static DateTime GetKonditionenDatum(this Beleg beleg)
        {
            // Same date rule as the position version, using the document's own delivery date.
            var konditionenDatum = ConversionHelper.ToBoolean(beleg.UserProperties["USER_IstPreisbasisLiefertermin"].Value) ? beleg.Liefertermin : beleg.Belegdatum;
            if (!DateTimeHelper.IsValidDate(konditionenDatum))
                konditionenDatum = beleg.Belegdatum;
            return konditionenDatum;
        }

        internal static bool IstGueltigVonBis(this KonditionItem kond, BelegPosition pos)
        {
            var konditionenDatum = GetKonditionenDatum(pos);
            // A missing end date counts as DateTime.MaxValue and a missing start date as
            // DateTime.MinValue, so a condition with neither bound is always valid.
            var gueltigBis = kond.GueltigBis.HasValue ? kond.GueltigBis.GetValueOrDefault() : DateTime.MaxValue;
            // Both bounds are inclusive, so a condition whose end date equals the key date is
            // still valid.
            return kond.GueltigVon.GetValueOrDefault() <= konditionenDatum && konditionenDatum <= gueltigBis;
        }

        internal static string GetKonditioneListeId(this Beleg beleg)
        {
            // The condition list id is read from the document's USER_Konditionsliste field as
            // text.
            return ConversionHelper.ToString(beleg.UserProperties["USER_Konditionsliste"].Value);
        }


        public static bool TrySetEinzelPreis(this BelegPosition pos)
        {
            // The current price is saved as the original only when it differs from the stored
            // original; otherwise nothing changes and false is returned.
            var istSaveAsOrignal = ConversionHelper.ToDecimal(pos.UserProperties["USER_KondOriginalPreis"].Value) != pos.Einzelpreis;
            if (!istSaveAsOrignal)
                return false;

            pos.UserProperties["USER_KondOriginalPreis"].Value = pos.Einzelpreis;
            // Marks the saved price as manual, and SetStaffelKonditionen restores this flag when
            // no tier condition exists.
            pos.UserProperties["USER_KondOriginalPreisManuell"].Value = true;

            return true;
        }

        public static bool TrySetRabatt(this BelegPosition pos)
        {
            // Works like TrySetEinzelPreis for the discount, and it also sets the shared
            // USER_KondOriginalPreisManuell flag.
            var istSaveAsOrignal = ConversionHelper.ToDecimal(pos.UserProperties["USER_KondOriginalRabatt"].Value) != pos.Rabatt;
            if (!istSaveAsOrignal)
                return false;

            pos.UserProperties["USER_KondOriginalRabatt"].Value = pos.Rabatt;
            pos.UserProperties["USER_KondOriginalPreisManuell"].Value = true;

            return true;
        }
    }
}
