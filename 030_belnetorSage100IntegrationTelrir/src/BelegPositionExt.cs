/*
 * Extension methods that keep a document position's quantities consistent: packaging quantity,
 * quantity unit, unit price, process-position references and trade bill-of-material components.
 * The RecalcMenge overloads form a chain. The mandant overloads check mandant properties and
 * decide whether to round to a full packaging quantity. The core overload derives the user field
 * USER_MengeVP. The private overload converts that value back into the base quantity and
 * recalculates the position and its document. A short-valued flag in the position's property store
 * blocks nested recalculation while that runs. Article master data and a framework contract id are
 * loaded once per position and cached in the same store. The bill-of-material helpers recurse
 * through nested component collections bottom-up to derive component factors and parent
 * quantities.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Transactions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Shared.Data;
using FromSageMengenart = belnetor.Shared.FromSage.ArtikelMengenart;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;

namespace belnetor.Sage100.Integration.Telrirel
{
    public static class BelegPositionExt
    {
        /// <summary>
        /// Name of the user field that holds a referenced position id.
        /// GetHandleReferenzFromUserFieldIfRequired reads it when the position's own HandleReferenz
        /// is not positive.
        /// </summary>
        private const string BelPosReferenzBelPosId = "USER_ReferenzBelPosID";

        /// <summary>
        /// Ids of mandant properties read through PropertyManager.GetValue. The code compares the
        /// first with 2, reads the second as a text of document kinds and reads the third as a
        /// quantity kind number with default -1.
        /// </summary>
        private const int PropertyOpMengenberechnung = 250204308;
        private const int PropertyOpLieferscheine = 250204307;
        private const int PropertyDauerbelegsucheMengenart = 250203711;

        /// <summary>
        /// Gibt die Instanz des aktuellen Artikels als <see cref="MengenCalculator"/> zurück.
        /// </summary>
        /// <param name="belPos">Instanz des <see cref="BelegPosition"/>-Objekts.</param>
        /// <returns>Instanz einer <see cref="MengenCalculator"/>.</returns>
        public static MengenCalculator GetMengenCalculator(this BelegPosition belPos)
        {
            // The calculator is built from the position's own units, factors and decimal places.
            // The storage unit name is the fixed text "unknown" and the default quantity kind is
            // -1 cast, so callers always name the source or target kind in GetMenge/GetMengeBasis.
            return new MengenCalculator(belPos.BasisMengeneinheit,
                                        belPos.MengeBasisNks,
                                        "unknown",
                                        belPos.UmrechnungsfaktorLagerME,
                                        belPos.MengeLagerNks,
                                        belPos.HandelMengeneinheit,
                                        belPos.UmrechnungsfaktorHandelME,
                                        belPos.MengeHandelNks,
                                        belPos.VKVerpackungsMengeneinheit,
                                        belPos.VKUmrechnungsfaktorVerpackungsME,
                                        belPos.VKMengeVerpackungNks,
                                        (FromSageMengenart)(-1));
        }

        /// <summary>
        /// Sets the liefertermin.
        /// </summary>
        /// <param name="belPos">The bel pos.</param>
        /// <param name="liefertermin">The liefertermin.</param>
        public static void SetLiefertermin(this BelegPosition belPos, DateTime liefertermin)
        {
            // The previous date is captured before it is overwritten, so it can be stored as the
            // origin below.
            var alterLtTermin = belPos.Liefertermin;

            // Only the date part is kept. The delivery week is derived from that date by the DIN
            // 1355 calendar-week helper, so date and week always change together.
            belPos.Liefertermin = liefertermin.Date;
            belPos.Lieferwoche = CalendarWeekDIN1355.FromDate(liefertermin.Date).ToInt32;

            // A position with Handle 0, or a call that keeps the same date, only updates date and
            // week and leaves the origin field untouched.
            if (belPos.Handle == 0) return;
            if (liefertermin.Date == alterLtTermin.Date) return;

            // Lieferterminursprung verwalten
            if (!belPos.UserProperties.Contains("USER_LieferterminUrsprung"))
                return;

            // The origin field receives the date that was in place before this change. Each later
            // change with a new date overwrites it again, so it holds the date before the most
            // recent change.
            belPos.set_UserProperty("USER_LieferterminUrsprung",
                                       alterLtTermin.Date);
        }

        /// <summary>
        /// Caps the quantities of the process-position references so they don't exceed the position
        /// quantity. The references are grouped by reference level, and each group's running sum is
        /// capped separately at pos.Menge. Only Menge is capped; MengeBasis is set only on the
        /// single-reference path.
        /// </summary>
        public static void UpdateVorgangsReferenzen(this BelegPosition pos)
        {
            try
            {
                // With no references there is nothing to adjust.
                if (pos.VorgangspositionsReferenzen.Count <= 0) return;
                // When the position does not report several references, every reference takes over
                // the position's Menge and MengeBasis before the capping below, so it simply
                // follows the position.
                if (!pos.HatMehrereVorgangspositionsReferenzen)
                {
                    foreach (var vorReferenz in pos.VorgangspositionsReferenzen)
                    {
                        vorReferenz.Menge = pos.Menge;
                        vorReferenz.MengeBasis = pos.MengeBasis;
                    }
                }

                decimal ebene2 = 0;
                decimal ebene3 = 0;
                decimal ebene4 = 0;
                decimal ebene5 = 0;
                decimal ebene6 = 0;
                // A reference's level is the first of ReferenzEbene2 to ReferenzEbene5 that is 0.
                // References with all four set share the last bucket. Example with Menge 10 and
                // two level-2 references of 6 and 7: the first stays 6 (sum 6); the second has 6 +
                // 7 > 10, so it becomes 4 (sum 10). References below the cap are never raised.
                foreach (var vorReferenz in pos.VorgangspositionsReferenzen)
                {
                    if (vorReferenz.ReferenzEbene2 == 0)
                    {
                        if (ebene2 + vorReferenz.Menge > pos.Menge)
                            vorReferenz.Menge = pos.Menge - ebene2;
                        ebene2 += vorReferenz.Menge;
                    }
                    else if (vorReferenz.ReferenzEbene3 == 0)
                    {
                        if (ebene3 + vorReferenz.Menge > pos.Menge)
                            vorReferenz.Menge = pos.Menge - ebene3;
                        ebene3 += vorReferenz.Menge;
                    }
                    else if (vorReferenz.ReferenzEbene4 == 0)
                    {
                        if (ebene4 + vorReferenz.Menge > pos.Menge)
                            vorReferenz.Menge = pos.Menge - ebene4;
                        ebene4 += vorReferenz.Menge;
                    }
                    else if (vorReferenz.ReferenzEbene5 == 0)
                    {
                        if (ebene5 + vorReferenz.Menge > pos.Menge)
                            vorReferenz.Menge = pos.Menge - ebene5;
                        ebene5 += vorReferenz.Menge;
                    }
                    else if (vorReferenz.ReferenzEbene5 != 0)
                    {
                        if (ebene6 + vorReferenz.Menge > pos.Menge)
                            vorReferenz.Menge = pos.Menge - ebene6;
                        ebene6 += vorReferenz.Menge;
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }


        public static void RemoveEmptyLagerPos(this BelegPosition pos)
        {
            // Components are cleaned first through their own RemoveEmptyLagerPos. Then storage
            // lines of this position with a base quantity of exactly zero are removed.
            pos.Stueckliste.ForEach(st => st.RemoveEmptyLagerPos());
            pos.Lagerplatz.Remove(l => l.MengeBasis == decimal.Zero);
        }

        /// <summary>
        /// Sets every quantity of the position and its components to zero. Null storage-line and
        /// causer collections are replaced by empty ones so the loops below can run.
        /// </summary>
        public static void ResetMenge(this BelegPosition pos)
        {
            pos.Menge = decimal.Zero;
            pos.MengeBasis = decimal.Zero;
            if (pos.Lagerplatz == null)
                pos.Lagerplatz = new LagerPositionCollection();
            pos.Lagerplatz.ResetMenge();

            if (pos.VerursacherCollection == null)
                pos.VerursacherCollection = new BelegPositionVerursacherCollection();
            foreach (var ersacher in pos.VerursacherCollection)
            {
                ersacher.MengeBasis = decimal.Zero;
            }

            // This must run after Menge is zero. Each reference then hits the cap: with Menge 0, a
            // reference of 5 gives 0 + 5 > 0 and becomes 0 - 0 = 0. All positive reference
            // quantities therefore end at zero.
            UpdateVorgangsReferenzen(pos);
            pos.RefreshBasismenge(true, 0);

            // Each component is reset through the BelegStueckliste overload, which recurses into
            // nested component lists.
            foreach (var stlPos in pos.Stueckliste)
            {
                ResetMenge(stlPos);
            }
        }

        /// <summary>
        /// Zeroes a component's base quantity and storage lines, then recurses into its
        /// sub-components. A null sub-list is replaced by an empty one.
        /// </summary>
        public static void ResetMenge(this BelegStueckliste stck)
        {
            stck.MengeBasis = decimal.Zero;
            if (stck.Lagerplatz == null)
                stck.Lagerplatz = new LagerPositionCollection();
            stck.Lagerplatz.ResetMenge();
            if (stck.Stuecklisten == null)
                stck.Stuecklisten = new BelegStuecklisteCollection();
            foreach (var subStlPos in stck.Stuecklisten)
            {
                ResetMenge(subStlPos);
            }
        }

        public static void RecalcMenge(this BelegPosition belegPosition, bool recalcVpMenge, bool recalcToMengeToFullVpMenge)
        {
            // The recalculation flag is created as 0 on first use. The private overload sets it to
            // -1 while it recalculates and back to 0 afterwards. While it reads as true, this call
            // returns at once, so a RecalcMenge reached from those Calculate calls changes
            // nothing.
            if (!belegPosition.GARRITIXProperties.ExistParameter("belnetorRecalcVerpackungsmenge"))
                belegPosition.GARRITIXProperties.ShortValues["belnetorRecalcVerpackungsmenge"] = 0;
            if (ConversionHelper.ToBoolean(belegPosition.GARRITIXProperties.ShortValues["belnetorRecalcVerpackungsmenge"]))
                return;

            UpdateVorgangsReferenzen(belegPosition);

            var mengeCalc = belegPosition.GetMengenCalculator();

            var belPosParent = belegPosition.Parent;

            // The colli count from the user field, or 0 when the position has no such field.
            var menge = belegPosition.UserProperties.Contains("USER_ColliAnzahl")
                    ? ConversionHelper.ToDecimal(belegPosition.get_UserDefinedProperty("USER_ColliAnzahl"))
                    : decimal.Zero;

            // The packaging quantity USER_MengeVP is chosen in one of three ways. If the document
            // kind counts as delivered in the balance statistics and the colli count is above 0,
            // the colli count is used. Otherwise, a position already in the packaging unit uses
            // its Menge. Any other position has its base quantity converted to the packaging unit.
            if (recalcVpMenge)
            {
                if (belPosParent.Belegart.GleichgewichtsStatistikGeliefert && menge > decimal.Zero)
                    belegPosition.set_UserProperty("USER_MengeVP", menge);
                else
                {
                    if (belegPosition.Mengenart == ArtikelMengenart.Verpackungsmengenart)
                        belegPosition.set_UserProperty("USER_MengeVP", belegPosition.Menge);
                    else
                        belegPosition.set_UserProperty("USER_MengeVP", mengeCalc.GetMenge(belegPosition.MengeBasis, FromSageMengenart.Verpackungsmengenart, true));
                }

                // Only when rounding to a full packaging quantity is wanted is the base quantity
                // rebuilt from the new packaging quantity. Otherwise the base quantity stays as it
                // is and only USER_MengeVP changes.
                if (recalcToMengeToFullVpMenge)
                    RecalcMenge(belegPosition, mengeCalc);
            }
            else
            {
                // Without recalculating the packaging quantity, the base quantity is rebuilt from
                // the USER_MengeVP value already stored.
                RecalcMenge(belegPosition, mengeCalc);
            }
        }

        public static void RecalcMenge(this BelegPosition belegPosition, Mandant man, bool recalcVpMenge, bool propertyCheck)
        {
            // With propertyCheck set, nothing happens when the mandant property reads 2 or the
            // article marks its packaging quantity as manual. Without propertyCheck, both checks
            // are skipped.
            if (propertyCheck)
            {
                if (
                        ConversionHelper.ToInt16(man.PropertyManager.GetValue(PropertyOpMengenberechnung)) ==
                        2) { return; }

                if (belegPosition.IstMengeVpManuell(man)) { return; }
            }
            RecalcMenge(belegPosition, man, recalcVpMenge);
        }

        public static void RecalcMenge(this BelegPosition belegPosition, Mandant man, bool recalcVpMenge = true)
        {
            if (recalcVpMenge)
            {
                // A zero base quantity gives a packaging quantity of 0 and returns before any
                // recalculation.
                if (belegPosition.MengeBasis == decimal.Zero)
                {
                    belegPosition.set_UserProperty("USER_MengeVP", 0);
                    return;
                }
            }
            var belegRechnungsartenIncludingAn =
                    ConversionHelper.ToString(man.PropertyManager.GetValue(PropertyOpLieferscheine));

            // Full-packaging rounding is off when the parent document's Kennzeichen occurs in the
            // property text. The test is a case-insensitive substring test. Example: property
            // "VLVR" and Kennzeichen "vl" gives "VL" found, so the flag is false and only
            // USER_MengeVP is refreshed.
            var recalcToMengeToFullVpMenge =
                    !belegRechnungsartenIncludingAn.ToUpper().ToUpper()
                                                   .Contains(belegPosition.Parent.Kennzeichen.ToUpper());

            RecalcMenge(belegPosition, recalcVpMenge, recalcToMengeToFullVpMenge);
        }

        public static bool IstMengeVpManuell(this BelegPosition belegPosition, Mandant mandant)
        {
            // Returns null for position types without an article, which makes the answer false.
            var artikelItem = belegPosition.ArtikelItem(mandant);
            if (artikelItem == null) { return false; }

            if (!artikelItem.UserDefinedFields.Contains("USER_IstMengeVPManuell"))
            {
                return false;
            }

            // The article's user field decides. A missing field also counts as false.
            return ConversionHelper.ToBoolean(artikelItem.UserDefinedFields["USER_IstMengeVPManuell"].Value);
        }

        // ReSharper disable once InconsistentNaming
        public static List<BelegStueckliste> StuecklisteFlattern(this BelegPosition belPos)
        {
            // Only trade bills of material have components to flatten. Other positions get an
            // empty list, not null.
            if (Stuecklistentyp.Handelsstueckliste != belPos.Stuecklistentyp)
                return new List<BelegStueckliste>();

            // The result holds only leaf components, in depth-first order. Nested trade lists are
            // replaced by their own components.
            return GetStuecklisteItems(belPos.Stueckliste);
        }

        // ReSharper disable once InconsistentNaming
        public static List<BelegPosition> StuecklisteHslAufloesen(this BelegPosition pos)
        {
            // Unlike StuecklisteFlattern, this returns null, not an empty list, for positions that
            // are not trade bills of material and for empty component lists.
            if (Stuecklistentyp.Handelsstueckliste != pos.Stuecklistentyp)
                return null;
            if (pos.Stueckliste == null || !(pos.Stueckliste.Count > 0))
                return null;

            var newPosList = new List<BelegPosition>();

            // One new position per top-level component, created by ToBelegPosition with this
            // position as the source. Nested components are not flattened here.
            foreach (var x in pos.Stueckliste)
            {
                newPosList.Add(x.ToBelegPosition(pos));
            }
            return newPosList;
        }

        public static List<BelegPosition> StuecklisteHslAufloesenStammdaten(this BelegPosition pos, Mandant man)
        {
            // Builds the component positions from the article master bill of material, not from
            // the document's own components. Non-trade positions give null.
            if (Stuecklistentyp.Handelsstueckliste != pos.Stuecklistentyp)
                return null;

            var newPosList = new List<BelegPosition>();

            foreach (var stliste in pos.ArtikelItem(man).Stueckliste)
            {
                var newPos = new BelegPosition(pos.Parent);
                newPos.Initialize(Positionstyp.Artikelposition);
                newPos.SetArtikel(stliste.Element, stliste.AuspraegungID);
                newPos.Liefertermin = pos.Liefertermin;
                newPos.Lieferwoche = pos.Lieferwoche;
                // Base quantity is the master quantity per unit times the parent's base quantity.
                // Example: 2 per set and a parent base of 5 gives 10. A master line without a
                // quantity gives 0.
                newPos.MengeBasis = (stliste.Menge ?? decimal.Zero) * pos.MengeBasis;
                newPos.RefreshMenge(true, 0);
                newPos.Calculate();
                UpdateVorgangsReferenzen(newPos);
                // Each new position records the parent's HandleNew in the property store, so it
                // can be traced back to the position it was expanded from.
                newPos.GARRITIXProperties.IntegerValues["belnetorReferenzBelPosId"] = pos.HandleNew;

                newPosList.Add(newPos);
            }
            return newPosList;
        }

        public static int GetHandleReferenzFromUserFieldIfRequired(this BelegPosition pos)
        {
            // A positive HandleReferenz wins. Otherwise the user field is used when present; if
            // not, the non-positive HandleReferenz is returned unchanged.
            if (pos.HandleReferenz > 0)
                return pos.HandleReferenz;

            if (!pos.UserProperties.Contains(BelPosReferenzBelPosId))
                return pos.HandleReferenz;

            var handleReferenz = ConversionHelper.ToInt32(pos.UserProperties[BelPosReferenzBelPosId].Value);
            return handleReferenz;
        }

        public static int RahmenvertragsHandleLoad(this BelegPosition pos, Mandant man)
        {
            if (pos.Positionstyp != Positionstyp.Artikelposition
                && pos.Positionstyp != Positionstyp.TauschAustauschposition)
                return 0;

            // The framework-contract id is cached in the GARRITIX properties after the first query. The
            // query reads uncommitted data and gives 0 when no row exists.
            if (pos.GARRITIXProperties.ExistParameter("belnetorRahmenvertragsHandleLoad"))
                return pos.GARRITIXProperties.IntegerValues["belnetorRahmenvertragsHandleLoad"];

            // The parameters are bound by name from the anonymous object. RavPosId is compared
            // with the position's RahmenvertragPosHandleLoad, and a missing row yields 0.
            const string sql = "select RahmenId from ELBELORRahmenvertragPositionen rp with (readuncommitted) where Mandant = @Mandant and RavPosId = @RahmenvertragPosHandleLoad";

            // The cached id is not reloaded on later calls, even if RahmenvertragPosHandleLoad
            // changes afterwards.
            pos.GARRITIXProperties.IntegerValues["belnetorRahmenvertragsHandleLoad"] = man.MainDevice.QueryFirstOrDefault<int>(
                sql, new { Mandant = man.Id, pos.RahmenvertragPosHandleLoad });

            return pos.GARRITIXProperties.IntegerValues["belnetorRahmenvertragsHandleLoad"];
        }

        public static ArtikelItem ArtikelItem(this BelegPosition pos, Mandant man)
        {
            // Only article, exchange and biotechnology storage positions have an article. Every
            // other type gets null and nothing is cached.
            if (pos.Positionstyp != Positionstyp.Artikelposition && pos.Positionstyp != Positionstyp.TauschAustauschposition
                && pos.Positionstyp != Positionstyp.LagerpositionBiotechnologie)
                return null;

            // The loaded article is cached in the GARRITIX properties. It is reloaded whenever the
            // cached item's article number no longer matches, for example after the article was
            // changed.
            var itemBelnetorArtikel = pos.GARRITIXProperties.ExistParameter("belnetorArtikelItem")
                    ? pos.GARRITIXProperties.ObjectValues["belnetorArtikelItem"] as ArtikelItem
                    : ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id,
                                      pos.Artikelnummer,
                                      true);

            // A null cached entry also fails this comparison, so a missing item is looked up again
            // on each call.
            if (itemBelnetorArtikel?.Artikelnummer != pos.Artikelnummer)
                itemBelnetorArtikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                                                    man.Id,
                                                    pos.Artikelnummer, true);

            // The result is stored even when it is null.
            pos.GARRITIXProperties.ObjectValues["belnetorArtikelItem"] = itemBelnetorArtikel;
            return itemBelnetorArtikel;
        }

        public static ArtikelVariantItem ArtikelVariant(this BelegPosition pos, Mandant man)
        {
            var item = pos.ArtikelItem(man);
            if (item == null) return null;

            // The variant whose AuspraegungID equals the position's AuspraegungsHandle, or null
            // when there is no article or no matching variant.
            return item.Varianten.Find(v => v.AuspraegungID == pos.AuspraegungsHandle);
        }

        public static void RefreshStuecklistenFaktor(this BelegPosition pos, Mandant man, bool reInitFaktor)
        {
            if (Stuecklistentyp.Handelsstueckliste != pos.Stuecklistentyp)
                return;

            // The parent's article master is passed down so components can take their factors from
            // its bill of material.
            RefreshStuecklistenFaktor(man, pos.Stueckliste, pos.ArtikelItem(man), reInitFaktor);
        }

        public static void RefreshMengeFromStuecklisten(this BelegPosition pos, bool validateFullMenge)
        {
            if (Stuecklistentyp.Handelsstueckliste != pos.Stuecklistentyp)
                return;

            // parent artikel
            var calcHandelsStuecklistenMenge = CalculateHandelsStuecklistenMenge(pos.Stueckliste, validateFullMenge);
            // If every component has a zero base quantity, the parent keeps its quantity instead
            // of dropping to the derived value.
            if (!pos.Stueckliste.Any(s => s.MengeBasis != decimal.Zero))
                return;

            pos.MengeBasis = calcHandelsStuecklistenMenge;
            pos.RefreshMenge(true, 0);
        }

        /// <summary>
        /// Sets each component's MengeFaktor, the component base quantity per unit of its parent.
        /// Nested trade lists are handled bottom-up. Their own base quantity is derived from their
        /// children, with full-quantity validation only when factors are not being re-initialised.
        /// </summary>
        private static void RefreshStuecklistenFaktor(Mandant man, BelegStuecklisteCollection stueckliste, ArtikelItem artikelItem, bool reInitFaktor)
        {
            foreach (var stck in stueckliste)
            {
                if (Stuecklistentyp.Handelsstueckliste == stck.Stuecklistentyp)
                {
                    RefreshStuecklistenFaktor(man, stck.Stuecklisten, ((BelegStueckliste)stck).ArtikelItem(man), reInitFaktor);
                    stck.MengeBasis = CalculateHandelsStuecklistenMenge(stck.Stuecklisten, !reInitFaktor);
                }

                // A component with no quantity gets factor 0. Factor 0 excludes it in
                // CalculateHandelsStuecklistenMenge.
                if (stck.MengeBasis == decimal.Zero)
                {
                    stck.MengeFaktor = decimal.Zero;
                    continue;
                }

                // Without re-initialisation, a factor that is already set is kept.
                if (!reInitFaktor && stck.MengeFaktor != decimal.Zero)
                {
                    continue;
                }

                // With re-initialisation and a linked process-position component, the factor is
                // copied from the same component on another document. The current document and
                // this row are excluded, and the row with the lowest BelID wins. If no such row
                // exists, the factor stays unchanged.
                if (reInitFaktor && stck.VorgangspositionStuecklisteHandle > 0)
                {
                    var pl = new QueryParameterList();
                    pl.AddClauseParameter("Mandant", man.Id, ClauseParameterComparisonType.Equals);
                    pl.AddClauseParameter("VorPosStID", stck.VorgangspositionStuecklisteHandle,
                                          ClauseParameterComparisonType.Equals);
                    pl.AddClauseParameter("BelID", stck.BelegHandle, ClauseParameterComparisonType.NotEquals);
                    pl.AddClauseParameter("BelPosStID", stck.Handle, ClauseParameterComparisonType.NotEquals);

                    VKBelegeStuecklistenSet stuecklisten = man.MainDevice.Entities.VKBelegeStuecklisten.GetList(pl);

                    if (stuecklisten != null && stuecklisten.Any())
                        stck.MengeFaktor = stuecklisten.OrderBy(b => b.BelIDValue).FirstOrDefault().MengeFaktorValue;
                }
                else
                {
                    // Otherwise the factor comes from the article master bill of material. The
                    // lookup ignores case. A component missing from the master keeps its current
                    // factor.
                    var stuecklisteItemBelnetor =
                        artikelItem.Stueckliste.Find(b => b.Element.ToLower() == stck.Artikelnummer.ToLower());

                    if (stuecklisteItemBelnetor != null)
                        stck.MengeFaktor = stuecklisteItemBelnetor.Menge.GetValueOrDefault();
                }
            }
        }

        // ReSharper disable once InconsistentNaming
        private static decimal CalculateHandelsStuecklistenMenge(BelegStuecklisteCollection stueckliste, bool validateFullMenge)
        {
            decimal newMenge = decimal.Zero;
            decimal? firstMengeBasis = null;

            var firstFaktorId = new Dictionary<string, decimal>();
            foreach (var stck in stueckliste)
            {
                // Components with factor 0 are skipped, which also makes the division below safe.
                if (stck.MengeFaktor == decimal.Zero)
                    continue;

                // Without validation, a component with zero base quantity is dropped from this and
                // later passes by setting its factor to 0. With validation it is counted with
                // coverage 0.
                if (stck.MengeBasis == decimal.Zero && !validateFullMenge)
                {
                    stck.MengeFaktor = decimal.Zero;
                    continue;
                }

                if (Stuecklistentyp.Handelsstueckliste == stck.Stuecklistentyp)
                {
                    // A nested trade list first gets its own quantity from its children. When not
                    // validating and that quantity changed, the children's factors are re-derived
                    // from it.
                    newMenge = CalculateHandelsStuecklistenMenge(stck.Stuecklisten, validateFullMenge);

                    if (stck.MengeBasis != newMenge)
                    {
                        stck.MengeBasis = newMenge;

                        if (!validateFullMenge)
                            CalculateStuecklistenFaktor(stck.MengeBasis, stck.Stuecklisten);
                    }
                }
                // Example: base 10, factor 3 and 2 decimals give 3.33.
                newMenge = Math.Round((stck.MengeBasis / stck.MengeFaktor), stck.MengeBasisNks);
                if (validateFullMenge)
                {
                    // Each coverage must equal the coverage of the component just before it. The
                    // first mismatch throws with both article numbers.
                    if (firstMengeBasis.HasValue && newMenge != firstMengeBasis.Value)
                        throw new OfficeLineException(string.Format(Properties.Resources.ErrMengeFuerStuecklistenartikelX0Ungueltig, stck.Artikelnummer, stck.Parent.Artikelnummer));
                }
                // The key is article number plus variant handle. If the same article and variant
                // appear twice in one level, the smaller non-zero coverage is kept.
                var faktorKey = $"{stck.Artikelnummer}:{stck.AuspraegungsHandle}";
                decimal faktorVorher;
                if (!firstFaktorId.TryGetValue(faktorKey, out faktorVorher) || faktorVorher == decimal.Zero ||
                    (newMenge != decimal.Zero && newMenge < faktorVorher))
                    firstFaktorId[faktorKey] = newMenge;
                firstMengeBasis = newMenge;
            }

            // The result is the smallest non-zero coverage across all keys.
            if (firstFaktorId.Any() && firstFaktorId.Values.Where(b => b != decimal.Zero).Any())
                newMenge = firstFaktorId.Values.Where(b => b != decimal.Zero).Min(b => b);

            // If every counted component covers zero, the result is 1. If no component was counted
            // at all, the result is 0.
            if (firstFaktorId.Any() && !firstFaktorId.Values.Where(b => b != decimal.Zero).Any() &&
                firstFaktorId.Values.Where(b => b == decimal.Zero).Any())
                newMenge = decimal.One;

            // Without validation, the factors of this level are recomputed against the result.
            // Example: result 4 with bases 10 and 12 gives factors 2.5 and 3.
            if (!validateFullMenge) CalculateStuecklistenFaktor(newMenge, stueckliste);
            return newMenge;
        }

        private static void CalculateStuecklistenFaktor(decimal mengeBasisParent, BelegStuecklisteCollection stueckliste)
        {
            // A zero parent quantity leaves all factors unchanged, which avoids dividing by zero.
            if (mengeBasisParent == decimal.Zero) return;
            foreach (var stck in stueckliste)
            {
                if (stck.MengeBasis == decimal.Zero)
                    stck.MengeFaktor = decimal.Zero;
                else
                    stck.MengeFaktor = stck.MengeBasis / mengeBasisParent;
            }
        }

        #region Refresh Items

        /// <summary>
        /// Requires USER_MengeVP to exist, because the indexer reads its Value. The packaging
        /// quantity is converted back to the base quantity, and Menge is refreshed from it.
        /// </summary>
        private static void RecalcMenge(BelegPosition belegPosition, MengenCalculator mengeCalc)
        {
            // hier keine manipulation der Menge Basis. Wenn automatisch bestimmte Werte von System her eingesprungen ist, wie bei Mengenumrechnung muss vorher geprüft werden (PreSave)
            belegPosition.MengeBasis = mengeCalc.GetMengeBasis(ConversionHelper.ToDecimal(belegPosition.UserProperties["USER_MengeVP"].Value),
                                                               FromSageMengenart.Verpackungsmengenart, false);
            belegPosition.RefreshMenge(true, 0);

            // The flag covers the reference update and both Calculate calls. If one of them
            // throws, the flag stays -1, and the public RecalcMenge(bool, bool) then returns at
            // once on later calls.
            belegPosition.GARRITIXProperties.ShortValues["belnetorRecalcVerpackungsmenge"] = -1;

            UpdateVorgangsReferenzen(belegPosition);

            belegPosition.Calculate();
            // The document totals are recalculated after the position's own values.
            belegPosition.Parent.Calculate(false);

            belegPosition.GARRITIXProperties.ShortValues["belnetorRecalcVerpackungsmenge"] = 0;
        }

        // ReSharper disable once InconsistentNaming
        public static void SetMengeArtBySharedOptionVerkauf(this BelegPosition position, Mandant mandant)
        {
            // Applies only to documents entered as sales, and only to article and exchange
            // positions.
            if (position.Parent.Erfassungsart != Erfassungsart.Verkauf)
                return;

            if (position.Positionstyp != Positionstyp.Artikelposition
                    && position.Positionstyp != Positionstyp.TauschAustauschposition)
                return;

            // -1 is both the default and the "not configured" value, so no change happens without
            // the mandant property.
            var mengenartShared = ConversionHelper.ToInt32(mandant.PropertyManager.GetValue(
                PropertyDauerbelegsucheMengenart, -1));

            if (mengenartShared == -1)
                return;

            if ((int)position.Mengenart == mengenartShared)
                return;

            // letztsichtiges Element wird immer herangezogen ...
            if (mengenartShared == (int)ArtikelMengenart.Verpackungsmengenart)
                return;

            // ReSharper disable once AssignNullToNotNullAttribute
            SetMengeArtBySharedOptionVerkauf(position, (ArtikelMengenart)mengenartShared);
        }

        /// <summary>
        /// Switches to the given quantity kind only when the position has a unit name for it. Other
        /// kinds, or an article without that unit, leave the position unchanged.
        /// </summary>
        private static void SetMengeArtBySharedOptionVerkauf(BelegPosition position, ArtikelMengenart mengeArt)
        {
            var mengeInformation = string.Empty;

            switch (mengeArt)
            {
            case ArtikelMengenart.Basismengenart:
                mengeInformation = position.BasisMengeneinheit;
                break;
            case ArtikelMengenart.Handelsmengenart:
                mengeInformation = position.HandelMengeneinheit;
                break;
            case ArtikelMengenart.Verpackungsmengenart:
                mengeInformation = position.VKVerpackungsMengeneinheit;
                break;
            }

            if (string.IsNullOrEmpty(mengeInformation))
                return;

            position.Mengeneinheit = mengeInformation;
            position.Mengenart = mengeArt;

            // After the unit changes, the base quantity, article price, average purchase price and
            // totals are refreshed in that order. Each step uses the values set by the one before.
            position.RefreshBasismenge(true, 0);
            position.RefreshArtikelpreis();
            position.RefreshMittlererEKPreis();

            position.Calculate();
        }

        public static void SetMengeart(this BelegPosition belPos, ArtikelMengenart mengeArt)
        {
            // Uses the position's current trade and packaging conversion factors.
            belPos.SetMengeart(mengeArt, belPos.UmrechnungsfaktorHandelME, belPos.VKUmrechnungsfaktorVerpackungsME);
        }

        /// <summary>
        /// Changes the quantity kind while keeping the unit price equal per base unit. The price is
        /// first converted to a base-unit price and then to the new unit. Zero factors count as 1.
        /// Example: trade price 24 with trade factor 12 gives base 2; packaging factor 5 then gives
        /// 2 × 12 × 5 = 120.
        /// </summary>
        public static void SetMengeart(this BelegPosition belPos, ArtikelMengenart mengeArt, decimal umrechnungsfaktorHandelME, decimal vkUmrechnungsfaktorVerpackungsME)
        {
            // The same kind is a no-op, so the price is not rounded or recalculated.
            if (belPos.Mengenart == mengeArt)
                return;

            var mengeArtAlt = belPos.Mengenart;

            if (umrechnungsfaktorHandelME == decimal.Zero)
                umrechnungsfaktorHandelME = 1;
            if (vkUmrechnungsfaktorVerpackungsME == decimal.Zero)
                vkUmrechnungsfaktorVerpackungsME = 1;

            decimal preisBasis = 0;
            // A storage-kind source throws here, before anything on the position is changed.
            switch (mengeArtAlt)
            {
            case ArtikelMengenart.Basismengenart:
                preisBasis = belPos.Einzelpreis;
                break;
            case ArtikelMengenart.Handelsmengenart:
                preisBasis = (belPos.Einzelpreis / umrechnungsfaktorHandelME);
                break;
            case ArtikelMengenart.Verpackungsmengenart:
                preisBasis = (belPos.Einzelpreis / vkUmrechnungsfaktorVerpackungsME / umrechnungsfaktorHandelME);
                break;
            case ArtikelMengenart.Lagermengenart:
                throw new NotSupportedException("Das Ändern der Mengenart für Position " + belPos.Positionsnummer +
                                                " in Lager wird nicht unterstützt.");
            }

            // A storage-kind target throws here, before the unit or kind is changed.
            switch (mengeArt)
            {
            case ArtikelMengenart.Basismengenart:
                belPos.Mengeneinheit = belPos.BasisMengeneinheit;
                break;
            case ArtikelMengenart.Handelsmengenart:
                belPos.Mengeneinheit = belPos.HandelMengeneinheit;
                break;
            case ArtikelMengenart.Verpackungsmengenart:
                belPos.Mengeneinheit = belPos.VKVerpackungsMengeneinheit;
                break;
            case ArtikelMengenart.Lagermengenart:
                throw new NotSupportedException("Das Ändern der Mengenart für Position " + belPos.Positionsnummer +
                                                " in Lager wird nicht unterstützt.");
            }

            belPos.Mengenart = mengeArt;
            // Menge is rebuilt from the unchanged base quantity in the new unit.
            belPos.RefreshMenge(true, 0);

            // A zero unit price stays zero under the new unit. Any other zero base price ends in
            // the exception below after the quantity unit has already been changed.
            if (preisBasis != decimal.Zero || belPos.Einzelpreis == decimal.Zero)
            {
                decimal preisNeu = 0;
                switch (mengeArt)
                {
                case ArtikelMengenart.Basismengenart:
                    preisNeu = preisBasis;
                    break;
                case ArtikelMengenart.Handelsmengenart:
                    preisNeu = (preisBasis * umrechnungsfaktorHandelME);
                    break;
                case ArtikelMengenart.Verpackungsmengenart:
                    preisNeu = (preisBasis * umrechnungsfaktorHandelME * vkUmrechnungsfaktorVerpackungsME);
                    break;
                case ArtikelMengenart.Lagermengenart:
                    throw new NotSupportedException("Das Ändern der Mengenart für Position " + belPos.Positionsnummer +
                                                    " in Lager wird nicht unterstützt.");
                }
                // The new price is rounded to 4 decimals before the position is recalculated.
                belPos.Einzelpreis = Math.Round(preisNeu, 4);
                belPos.Calculate();
            }
            else
            {
                var message = $"Änderung der Mengeneinheit von {mengeArtAlt} in {mengeArt} für Position {belPos.Positionsnummer} nicht möglch.";
                message += " Grund: Basismenge ist kein Vielfaches der erforderlichen Menge und der Einzelpreis ist geändert.";
                throw new NotSupportedException(message);
            }
        }

        #endregion

        #region GetStueckliste
        /// <summary>
        /// Depth-first walk. Nested trade lists contribute only their leaves and are not listed
        /// themselves, and an empty nested list adds nothing.
        /// </summary>
        private static List<BelegStueckliste> GetStuecklisteItems(BelegStuecklisteCollection stueckliste)
        {
            var items = new List<BelegStueckliste>();
            foreach (var stck in stueckliste)
            {
                if (Stuecklistentyp.Handelsstueckliste == stck.Stuecklistentyp)
                    items.AddRange(GetStuecklisteItems(stck.Stuecklisten));
                else
                    items.Add(stck);
            }
            return items;
        }
        #endregion
    }
}
