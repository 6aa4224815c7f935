/*
 * Keeps per-document additional-cost state (cost collections, a cost manager, reference helpers
 * and a posting manager) in the property bags of documents, lines and postings. Each object is
 * created on first request and stored, so later calls for the same object share it. The class also
 * works out allocation bases: which article lines qualify under an allocation method, the unit
 * label for a cost type, and each line's share of shipping units, weight or loading metres taken
 * from pallet references. Further helpers map allocation-method names to enum values and back,
 * read framework-contract ids, find a line from a position info record through a cascade of keys
 * and handles, and check which licences a document's costs need. Every method with a try block
 * logs the exception through TraceLog and rethrows it, so callers see the original error.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;
using Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp;
using Erfassungsart = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.OfficeLine.Integration.Paletten;
using belnetor.Sage100.Integration.Logging;
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Extensions;
using System.Collections;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;
using Renlarex.Settings.OfficeLine.ConfigurationService;
using Renlarex.Licensing.OfficeLine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// No static fields are kept here. Every cached object lives in the property bag of the Beleg,
    /// BelegPosition or Buchung passed in, so its lifetime and sharing follow that object.
    /// </summary>
    public static class BasicFunctions
    {
        #region Debugging

        /// <summary>
        /// Returns the CommonSettings flag as is; nothing is cached in this class.
        /// </summary>
        public static bool IsDebugMode()
        {
            return CommonSettings.IsDebugMode;
        }

        public static bool IsDebugDll()
        {
            return CommonSettings.IsDebugDll;
        }

        #endregion

        #region Belegreferenzen

        /// <summary>
        /// Empties the document's reference helper and releases its document locks. The existence
        /// check comes first because GetZusatzkostenBelegReferenzenHelper would create and store a
        /// new, empty helper, so a document that never had one is left unchanged.
        /// </summary>
        public static void ClearBelegZusatzkostenReferenzen(Mandant man, Beleg beleg)
        {
            //  Helper ist ggf. nicht instanziiert
            if (!BelegHatZusatzkostenBelegReferenzenHelper(beleg)) return;

            var zkBelegReferenzenHelper = GetZusatzkostenBelegReferenzenHelper(man, beleg);
            if (zkBelegReferenzenHelper == null) return;

            // Locks are released first and the helper is emptied afterwards. Both calls act on the
            // helper stored on the document, and the helper is not removed, so the next getter
            // call returns this same instance.
            zkBelegReferenzenHelper.ReleaseBelegLocks();
            zkBelegReferenzenHelper.Clear();
        }

        #endregion

        #region ZusatzkostenManager

        /// <summary>
        /// Each of these getters stores its object in the document's GARRITIX properties under a fixed
        /// key and creates and stores a new one on first access or when the stored value is null.
        /// Later calls for the same document return the same instance, so state lives as long as
        /// the document object.
        /// </summary>
        public static ZusatzkostenManager GetZusatzkostenManager(Mandant man, Beleg beleg)
        {
            // Null arguments fail fast. man is only checked here; the getter does not otherwise
            // use it.
            if (man == null) throw new ArgumentNullException("man");
            if (beleg == null) throw new ArgumentNullException("beleg");
            try
            {
                // A missing bag is created first, so ExistParameter and the later store never run
                // on null.
                if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
                ZusatzkostenManager zm = null;

                // ExistParameter guards the ObjectValues read. When the key is absent or holds
                // null, a new manager is built and stored under belnetorZusatzkostenManager.
                if (beleg.GarritixProperties.ExistParameter("belnetorZusatzkostenManager"))
                    zm = (ZusatzkostenManager)beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenManager"];

                if (zm == null)
                {
                    zm = new ZusatzkostenManager();
                    SetZusatzkostenManager(zm, beleg);
                }

                return zm;
            }
            catch (Exception ex)
            {
                // Any failure is logged and rethrown with its original stack, including an
                // InvalidCastException when the key holds an object of another type.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Document-level reference helper, created and stored under
        /// belnetorZusatzkostenBelegReferenzenHelper on first use. Call
        /// BelegHatZusatzkostenBelegReferenzenHelper instead when the lookup must not change the
        /// document.
        /// </summary>
        public static BelegReferenzenHelper GetZusatzkostenBelegReferenzenHelper(Mandant man, Beleg beleg)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (beleg == null) throw new ArgumentNullException("beleg");
            try
            {
                if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
                BelegReferenzenHelper helper = null;

                if (beleg.GarritixProperties.ExistParameter("belnetorZusatzkostenBelegReferenzenHelper"))
                    helper = (BelegReferenzenHelper)beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenBelegReferenzenHelper"];
                if (helper == null)
                {
                    helper = new BelegReferenzenHelper();
                    SetZusatzkostenBelegReferenzenHelper(helper, beleg);
                }

                return helper;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Line-level variant stored in the position's GARRITIXProperties; it is separate from the
        /// helper stored on the document.
        /// </summary>
        public static BelegReferenzenHelper GetZusatzkostenBelegReferenzenHelper(Mandant man, BelegPosition pos)
        {
            // man is checked here but not used to build the helper.
            if (man == null) throw new ArgumentNullException("man");
            if (pos == null) throw new ArgumentNullException("pos");
            try
            {
                if (pos.GARRITIXProperties == null) pos.GARRITIXProperties = new ParameterBag();
                BelegReferenzenHelper helper = null;

                if (pos.GARRITIXProperties.ExistParameter("belnetorZusatzkostenBelegReferenzenHelper"))
                    helper = (BelegReferenzenHelper)pos.GARRITIXProperties.ObjectValues["belnetorZusatzkostenBelegReferenzenHelper"];
                if (helper == null)
                {
                    helper = new BelegReferenzenHelper();
                    SetZusatzkostenBelegReferenzenHelper(helper, pos);
                }

                return helper;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reads the GARRITIX properties without creating anything, so the document is not changed by
        /// the check.
        /// </summary>
        public static bool BelegHatZusatzkostenBelegReferenzenHelper(Beleg beleg)
        {
            // A null document throws, whereas a missing bag simply counts as no helper.
            if (beleg == null) throw new ArgumentNullException("beleg");
            if (beleg.GarritixProperties == null) return false;

            BelegReferenzenHelper helper = null;

            if (beleg.GarritixProperties.ExistParameter("belnetorZusatzkostenBelegReferenzenHelper"))
                helper = (BelegReferenzenHelper)beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenBelegReferenzenHelper"];

            // A key that exists but holds null also counts as no helper, which matches the getter,
            // since the getter would replace such a value.
            if (helper == null) return false;
            return true;
        }

        /// <summary>
        /// ValidateLicense uses this check to filter lines before calling the position getter, so
        /// the licence check creates no helpers on lines.
        /// </summary>
        public static bool PositionHatZusatzkostenBelegReferenzenHelper(BelegPosition pos)
        {
            if (pos == null) throw new ArgumentNullException("pos");
            if (pos.GARRITIXProperties == null) return false;

            BelegReferenzenHelper helper = null;

            if (pos.GARRITIXProperties.ExistParameter("belnetorZusatzkostenBelegReferenzenHelper"))
                helper = (BelegReferenzenHelper)pos.GARRITIXProperties.ObjectValues["belnetorZusatzkostenBelegReferenzenHelper"];

            if (helper == null) return false;
            return true;
        }

        /// <summary>
        /// Ensures GarritixProperties exists before the factory is called with the document.
        /// </summary>
        public static IPalettenManager GetBelegPalettenManager(Mandant man, Beleg beleg)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (beleg == null) throw new ArgumentNullException("beleg");
            if (beleg.GarritixProperties == null)
                beleg.GarritixProperties = new ParameterBag();

            try
            {
                IPalettenManager pm = PalettenIntegrationFactory.GetPalettenManager(man, beleg);
                return pm;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// A dummy pallet manager belongs to one line. CalcBelegPositionVeUmlageBasis asks for one
        /// when a reference's pallet position is found neither on the line nor on its document.
        /// RemoveDummyPalettenManager is the matching call for the same line.
        /// </summary>
        public static IPalettenManager GetDummyPalettenManager(Mandant man, BelegPosition pos)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (pos == null) throw new ArgumentNullException("pos");
            try
            {
                IPalettenManager pm = PalettenIntegrationFactory.GetDummyPalettenManager(man, pos);
                return pm;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public static void RemoveDummyPalettenManager(Mandant man, BelegPosition pos)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (pos == null) throw new ArgumentNullException("pos");
            try
            {
                PalettenIntegrationFactory.RemoveDummyPalettenManager(man, pos);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Nothing is cached in this class; each call asks the factory again.
        /// </summary>
        public static IPalettenDataProvider GetPalettenDataProvider()
        {
            try
            {
                IPalettenDataProvider pm = PalettenIntegrationFactory.CreatePalettenDataProvider();
                return pm;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Asks the factory on every call. CalcBelegPositionVeUmlageBasis calls this once per line
        /// it evaluates.
        /// </summary>
        public static IPalPosReferenceDataProvider GetPalPosReferenceDataProvider()
        {
            try
            {
                IPalPosReferenceDataProvider pm = PalettenIntegrationFactory.CreatePalPosReferenceDataProvider();
                return pm;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #region belnetor.Sage100.Wawi.Zusatzkosten.Helper.R8

        /// <summary>
        /// Returns the unit label for the allocation base of a cost type: a currency code, kg, VE,
        /// LDM, or the common quantity unit of the lines. A non-empty positionen list replaces the
        /// line selection. Otherwise GetBelegPositionenByUmlageverfahren chooses the lines, limited
        /// to rahmenvertragIdList when mitRahmenvertrag is set.
        /// </summary>
        public static string GetUmlageBasisME(Mandant man, Beleg beleg, ZusatzkostenArtItem zusatzkostenArt, IList<BelegPosition> positionen = null, bool mitRahmenvertrag = false, IList<int> rahmenvertragIdList = null)
        {
            if (zusatzkostenArt == null) throw new ArgumentNullException("zusatzkostenArt");
            // The id list is only required when framework contracts are used; without
            // mitRahmenvertrag it is ignored.
            if (mitRahmenvertrag && rahmenvertragIdList == null) throw new ArgumentNullException("rahmenvertragIdList");

            string r = string.Empty;

            try
            {
                // R8
                //  010   mengenabhängig
                //  020   positionswertabhängig
                //  030   gewichtsabhängig
                //  031   Umlage VE-Gewicht
                //  040   frachtenabhängig
                //  041   Umlage VE-Anzahl
                //  050   LDM-Zahl
                //  060   lademetervolumenabhängig
                //  061   Umlage VE-Lademeter
                // Wenn aktuell keine Zuordnungsart aktiv ist, macht eine ungültige Umlagebasis auch nichts, oder...
                if (zusatzkostenArt.Zuordnungsart != ZkEnum.ZusatzkostenZuordnungsarten.KeineZuordnung)
                    return r;

                // Reached only when the cost type's Zuordnungsart is KeineZuordnung; every other
                // Zuordnungsart has already returned the empty string.
                switch (zusatzkostenArt.Umlageverfahren)
                {
                    case ZkEnum.ZusatzkostenUmlageverfahren.KeineUmlage:
                        r = string.Empty;
                        break;
                    case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachWert:
                        // Value allocation is labelled with the currency code returned by
                        // WaehrungsManager.GetEigenwaehrung.
                        r = man.WaehrungsManager.GetEigenwaehrung(-1).Wkz;
                        break;
                    case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachGewicht:
                        // Weight allocation and VE-weight allocation both yield kg.
                        r = "kg";
                        break;
                    case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEAnzahl:
                        r = "VE";
                        break;
                    case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEGewicht:
                        r = "kg";
                        break;
                    case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVELademeter:
                        r = "LDM";
                        break;
                    case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMenge:
                    case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeBasis:
                    case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeVerkauf:
                        // The three quantity methods share this branch. They differ only in which
                        // unit property the loop below reads from each line.
                        IList<BelegPosition> positionenTmp = new List<BelegPosition>();

                        // A given, non-empty list is copied as is, without filtering. A null or
                        // empty list falls back to the filtered line selection.
                        if (positionen != null && positionen.Any())
                            positionen.ToList().ForEach(p => positionenTmp.Add(p));
                        else
                        {
                            BelegPositionCollection bpc;
                            // With mitRahmenvertrag, the lines are limited to the given contract
                            // ids. Otherwise null is passed, which disables the contract filter.
                            if (mitRahmenvertrag)
                            {
                                bpc = GetBelegPositionenByUmlageverfahren(man, beleg, zusatzkostenArt.Umlageverfahren, rahmenvertragIdList);
                            }
                            else
                                bpc = GetBelegPositionenByUmlageverfahren(man, beleg, zusatzkostenArt.Umlageverfahren, (IList<int>)null);

                                // Whichever of the two selections was made, its lines are copied
                                // into positionenTmp here.
                                bpc.ToList().ForEach(p => positionenTmp.Add(p));
                        }

                        // The first non-blank unit becomes the label. Any later unit that differs,
                        // ignoring case, turns the label into the Str_Diverse text. Example: Stk,
                        // STK, Stk gives Stk; Stk, kg gives Str_Diverse; no lines gives the empty
                        // string.
                        string teilUmlagebasis = string.Empty;
                        foreach (BelegPosition bp in positionenTmp)
                        {
                            string currBasis;
                            switch (zusatzkostenArt.Umlageverfahren)
                            {
                                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMenge:
                                    currBasis = bp.Mengeneinheit;
                                    break;
                                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeBasis:
                                    currBasis = bp.BasisMengeneinheit;
                                    break;
                                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeVerkauf:
                                    currBasis = bp.HandelMengeneinheit;
                                    break;
                                default:
                                    // Cannot be reached, because only the three quantity methods
                                    // enter this loop.
                                    throw new System.NotSupportedException(string.Format(Properties.Resources.errUmlageverfahrenX0nichtUnterstuetzt, zusatzkostenArt.Umlageverfahren));
                            }

                            // A blank unit before a real one does not fix the label: blank then kg
                            // yields kg. A blank unit after the label is set counts as a
                            // difference and gives Str_Diverse.
                            if (string.IsNullOrWhiteSpace(teilUmlagebasis))
                                teilUmlagebasis = currBasis;
                            else
                            {
                                if (string.Equals(teilUmlagebasis, currBasis, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    continue;
                                }
                                else
                                {
                                    // Once the label is Str_Diverse it stays so, since every later
                                    // unit is compared against that text and either matches it or
                                    // sets it again.
                                    teilUmlagebasis = Properties.Resources.Str_Diverse;
                                }
                            }
                        }
                        r = teilUmlagebasis;
                        break;
                    default:
                        // Any other enum value raises NotSupportedException, with the method named
                        // in the message.
                        throw new System.NotSupportedException(string.Format(Properties.Resources.errUmlageverfahrenX0nichtUnterstuetzt, zusatzkostenArt.Umlageverfahren));
                }

                return r;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #region Extensions

        /// <summary>
        /// The four collection getters differ only in their key: belnetorZusatzkosten,
        /// belnetorZusatzkostenLoad, belnetorZusatzkostenReferenzen and
        /// belnetorZusatzkostenReferenzenLoad. Each keeps its own collection on the document,
        /// created empty on first access.
        /// </summary>
        public static ZusatzkostenCollection GetBelegZusatzkosten(Mandant man, Beleg beleg)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (beleg == null) throw new ArgumentNullException("beleg");
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            try
            {
                ZusatzkostenCollection kosten = null;

                if (beleg.GarritixProperties.ExistParameter("belnetorZusatzkosten"))
                    kosten = (ZusatzkostenCollection)beleg.GarritixProperties.ObjectValues["belnetorZusatzkosten"];

                if (kosten == null)
                {
                    kosten = new ZusatzkostenCollection();
                    SetBelegZusatzkosten(kosten, beleg);
                }

                return kosten;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// The Load collection sits under its own key and is a separate instance from the working
        /// collection returned by GetBelegZusatzkosten.
        /// </summary>
        public static ZusatzkostenCollection GetBelegZusatzkostenLoad(Mandant man, Beleg beleg)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (beleg == null) throw new ArgumentNullException("beleg");
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            try
            {
                ZusatzkostenCollection kosten = null;

                if (beleg.GarritixProperties.ExistParameter("belnetorZusatzkostenLoad"))
                    kosten = (ZusatzkostenCollection)beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenLoad"];

                if (kosten == null)
                {
                    kosten = new ZusatzkostenCollection();
                    SetBelegZusatzkostenLoad(kosten, beleg);
                }

                return kosten;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reference collection of the document, kept apart from the plain cost collection under
        /// belnetorZusatzkostenReferenzen.
        /// </summary>
        public static ZusatzkostenCollection GetBelegZusatzkostenReferenzen(Mandant man, Beleg beleg)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (beleg == null) throw new ArgumentNullException("beleg");
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            try
            {
                ZusatzkostenCollection kosten = null;

                if (beleg.GarritixProperties.ExistParameter("belnetorZusatzkostenReferenzen"))
                    kosten = (ZusatzkostenCollection)beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenReferenzen"];

                if (kosten == null)
                {
                    kosten = new ZusatzkostenCollection();
                    SetBelegZusatzkostenReferenzen(kosten, beleg);
                }

                return kosten;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Load counterpart of the reference collection, stored under
        /// belnetorZusatzkostenReferenzenLoad.
        /// </summary>
        public static ZusatzkostenCollection GetBelegZusatzkostenReferenzenLoad(Mandant man, Beleg beleg)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (beleg == null) throw new ArgumentNullException("beleg");
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            try
            {
                ZusatzkostenCollection kosten = null;

                if (beleg.GarritixProperties.ExistParameter("belnetorZusatzkostenReferenzenLoad"))
                    kosten = (ZusatzkostenCollection)beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenReferenzenLoad"];

                if (kosten == null)
                {
                    kosten = new ZusatzkostenCollection();
                    SetBelegZusatzkostenReferenzenLoad(kosten, beleg);
                }

                return kosten;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reads the line's key string. A missing key and a blank value both give the empty string,
        /// never null. As a side effect, a missing bag is created on the line.
        /// GetBelegPositionByPosInfo compares this value with PosKeyGuid.
        /// </summary>
        public static string GetBelegPositionKey(BelegPosition position)
        {
            String guid = null;

            if (position.GARRITIXProperties == null) 
                position.GARRITIXProperties = new ParameterBag();

            if (position.GARRITIXProperties.ExistParameter("belnetorZusatzkostenBelegPositionDetails"))
                guid = position.GARRITIXProperties.StringValues["belnetorZusatzkostenBelegPositionDetails"];

            if (string.IsNullOrWhiteSpace(guid)) guid = string.Empty;
            return guid;
        }

        /// <summary>
        /// Sums BetragEW over the split items that the document's manager holds for this line. The
        /// manager is taken from pos.Parent and is created there if absent.
        /// </summary>
        public static decimal GetPositionZusatzkostenBetrag(Mandant man, BelegPosition pos)
        {
            ZusatzkostenManager zm = GetZusatzkostenManager(man, pos.Parent);
            IList<ZusatzkostenSplitItem> splitItems = zm.GetPositionZusatzkostenSplitItems(man, pos);
            // With no split items the result is zero.
            if (!splitItems.Any()) return decimal.Zero;
            return splitItems.Sum(p => p.BetragEW);
        }

        /// <summary>
        /// Each of these setters overwrites whatever is stored under its key. SetBuchungsManager
        /// behaves differently and keeps an existing entry.
        /// </summary>
        public static void SetZusatzkostenManager(ZusatzkostenManager zm, Beleg beleg)
        {
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenManager"] = zm;
        }

        public static void SetZusatzkostenBelegReferenzenHelper(BelegReferenzenHelper helper, Beleg beleg)
        {
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenBelegReferenzenHelper"] = helper;
        }

        public static void SetZusatzkostenBelegReferenzenHelper(BelegReferenzenHelper helper, BelegPosition pos)
        {
            if (pos.GARRITIXProperties == null) pos.GARRITIXProperties = new ParameterBag();
            pos.GARRITIXProperties.ObjectValues["belnetorZusatzkostenBelegReferenzenHelper"] = helper;
        }

        public static void SetBelegZusatzkosten(ZusatzkostenCollection zk, Beleg beleg)
        {
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            beleg.GarritixProperties.ObjectValues["belnetorZusatzkosten"] = zk;
        }

        public static void SetBelegZusatzkostenLoad(ZusatzkostenCollection zk, Beleg beleg)
        {
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenLoad"] = zk;
        }

        public static void SetBelegZusatzkostenReferenzen(ZusatzkostenCollection zk, Beleg beleg)
        {
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenReferenzen"] = zk;
        }

        public static void SetBelegZusatzkostenReferenzenLoad(ZusatzkostenCollection zk, Beleg beleg)
        {
            if (beleg.GarritixProperties == null) beleg.GarritixProperties = new ParameterBag();
            beleg.GarritixProperties.ObjectValues["belnetorZusatzkostenReferenzenLoad"] = zk;
        }

        /// <summary>
        /// Stores the key that GetBelegPositionKey reads back and that step 1 of
        /// GetBelegPositionByPosInfo matches.
        /// </summary>
        public static void SetBelegPositionKey(BelegPosition position, String key)
        {
            if (position.GARRITIXProperties == null) 
                position.GARRITIXProperties = new ParameterBag();

            position.GARRITIXProperties.StringValues["belnetorZusatzkostenBelegPositionDetails"] = key;
        }

        /// <summary>
        /// Removes the key only when it is present. A line without a key keeps its state, apart
        /// from an empty bag created if none existed.
        /// </summary>
        public static void ResetBelegPositionKey(BelegPosition position)
        {
            if (position.GARRITIXProperties == null)
                position.GARRITIXProperties = new ParameterBag();

            if (!position.GARRITIXProperties.ExistParameter("belnetorZusatzkostenBelegPositionDetails")) return;
            position.GARRITIXProperties.RemoveParameter("belnetorZusatzkostenBelegPositionDetails");
        }

        #endregion

        #region Buchungsautomat

        /// <summary>
        /// Delegates without a ZusatzkostenBuchungsErfassung. The overload already logs and
        /// rethrows, and this catch logs again, so a single failure can appear twice in the log.
        /// </summary>
        public static BuchungsManager GetBuchungsManager(Mandant man, Buchung buchung)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (buchung == null) throw new ArgumentNullException("buchung");
            try
            {
                return GetBuchungsManager(man, buchung, null);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public static BuchungsManager GetBuchungsManager(
            Mandant man, Buchung buchung, 
            ZusatzkostenBuchungsErfassung zkBuchungsErfassung)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (buchung == null) throw new ArgumentNullException("buchung");
            try
            {
                BuchungsManager buchungsManager = null;
                // The posting's GarritixProperties is used as a dictionary, with the manager
                // stored under belnetorZusatzkostenBuchungsManager.
                if (buchung.GarritixProperties.ContainsKey("belnetorZusatzkostenBuchungsManager"))
                    buchungsManager = (BuchungsManager)buchung.GarritixProperties["belnetorZusatzkostenBuchungsManager"];

                // zkBuchungsErfassung is used only when a new manager is built. An existing
                // manager is returned unchanged, whatever is passed in.
                if (buchungsManager == null)
                {
                    buchungsManager = new BuchungsManager(man, buchung, zkBuchungsErfassung);
                    SetBuchungsManager(buchungsManager, buchung);
                }

                return buchungsManager;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Adds the manager only when the key is absent, so a second manager for the same posting
        /// is ignored and the first one stays.
        /// </summary>
        public static void SetBuchungsManager(BuchungsManager buchungsManager, Buchung buchung)
        {
            if (!buchung.GarritixProperties.ContainsKey("belnetorZusatzkostenBuchungsManager"))
                buchung.GarritixProperties.Add("belnetorZusatzkostenBuchungsManager", buchungsManager);
        }

        #endregion

        #region Eigene Basisklassen

        /// <summary>
        /// Maps a display name to the enum, ignoring case but otherwise requiring the exact text.
        /// Null, unknown text and keine Umlage all give KeineUmlage. Example: UMLAGE NACH WERT
        /// gives UmlageNachWert, while Umlage nach  Wert with two spaces gives KeineUmlage.
        /// </summary>
        public static ZkEnum.ZusatzkostenUmlageverfahren ZusatzkostenUmlageverfahren(String umlageverfahren)
        {
            if (string.Equals(umlageverfahren, "Umlage nach Gewicht", StringComparison.InvariantCultureIgnoreCase))
                return ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachGewicht;
            if (string.Equals(umlageverfahren, "Umlage nach Wert", StringComparison.InvariantCultureIgnoreCase))
                return ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachWert;
            if (string.Equals(umlageverfahren, "Umlage nach VE-Anzahl", StringComparison.InvariantCultureIgnoreCase))
                return ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEAnzahl;
            if (string.Equals(umlageverfahren, "Umlage nach VE-Gewicht", StringComparison.InvariantCultureIgnoreCase))
                return ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEGewicht;
            if (string.Equals(umlageverfahren, "Umlage nach VE-Lademeter", StringComparison.InvariantCultureIgnoreCase))
                return ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVELademeter;
            if (string.Equals(umlageverfahren, "Umlage nach Menge", StringComparison.InvariantCultureIgnoreCase))
                return ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMenge;
            if (string.Equals(umlageverfahren, "Umlage nach Basismenge", StringComparison.InvariantCultureIgnoreCase))
                return ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeBasis;
            if (string.Equals(umlageverfahren, "Umlage nach Verkaufsmenge", StringComparison.InvariantCultureIgnoreCase))
                return ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeVerkauf;
            return ZkEnum.ZusatzkostenUmlageverfahren.KeineUmlage;
        }

        /// <summary>
        /// Inverse of ZusatzkostenUmlageverfahren: every name returned here maps back to the same
        /// value, keine Umlage through that method's fallback. Unknown values give the empty
        /// string, which also maps back to KeineUmlage.
        /// </summary>
        public static String ZusatzkostenUmlageverfahrenBezeichnung(ZkEnum.ZusatzkostenUmlageverfahren umlageverfahren)
        {
            switch (umlageverfahren)
            {
                case ZkEnum.ZusatzkostenUmlageverfahren.KeineUmlage:
                    return "keine Umlage";
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachGewicht:
                    return "Umlage nach Gewicht";
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachWert:
                    return "Umlage nach Wert";
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEAnzahl:
                    return "Umlage nach VE-Anzahl";
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEGewicht:
                    return "Umlage nach VE-Gewicht";
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVELademeter:
                    return "Umlage nach VE-Lademeter";
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMenge:
                    return "Umlage nach Menge";
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeBasis:
                    return "Umlage nach Basismenge";
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeVerkauf:
                    return "Umlage nach Verkaufsmenge";
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Weight lookups pass straight through to ZusatzkostenDivData. The LME variant is the one
        /// the line filter uses to drop weightless lines.
        /// </summary>
        public static decimal ArtikelGewichtLME(Mandant man, string artikelnummer, int auspraegungId)
        {
            return ZusatzkostenDivData.ArtikelGewichtLME(man, artikelnummer, auspraegungId);
        }

        public static decimal ArtikelGewicht(Mandant man, string artikelnummer, int auspraegungId)
        {
            return ZusatzkostenDivData.ArtikelGewicht(man, artikelnummer, auspraegungId);
        }

        /// <summary>
        /// Passes through to ZusatzkostenDivData; the line filter for the VE methods calls this.
        /// </summary>
        public static bool IstPalettenArtikel(Mandant man, string artikelnummer)
        {
            return ZusatzkostenDivData.IstPalettenArtikel(man, artikelnummer);
        }

        // bestehende Positionen werden nicht hinzugefügt!
        public static BelegPositionCollection GetBelegPositionenByUmlageverfahren(
            Mandant man, Beleg beleg, ZkEnum.ZusatzkostenUmlageverfahren umlageverfahren, int rahmenvertragId)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (beleg == null) throw new ArgumentNullException("beleg");

            // A single id becomes a one-element list, which is never empty, so the contract filter
            // always applies here. Example: id 0 keeps only the lines without any contract.
            IList<int> rahmenvertragIdList = new List<int> {rahmenvertragId};

            return GetBelegPositionenByUmlageverfahren(man, beleg, umlageverfahren, rahmenvertragIdList);
        }

        // bestehende Positionen werden nicht hinzugefügt!
        public static BelegPositionCollection GetBelegPositionenByUmlageverfahren(
            Mandant man, Beleg beleg, ZkEnum.ZusatzkostenUmlageverfahren umlageverfahren, 
            IList<int> rahmenvertragIdList)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (beleg == null) throw new ArgumentNullException("beleg");
            try
            {
                // Only article lines are considered. Each line with a non-zero base for the method
                // goes into a new collection through AddWithoutNewHandle.
                BelegPositionCollection bpc = new BelegPositionCollection();

                foreach (
                    BelegPosition bp in
                        beleg.Positionen.Where(p => (Positionstyp)p.Positionstyp == Positionstyp.Artikelposition))
                {
                    // A null or empty id list disables the contract filter. Otherwise a line stays
                    // only if its id from GetPositionRahmenvertragId is in the list.
                    if (rahmenvertragIdList != null && rahmenvertragIdList.Any())
                    {
                        int posRahmenvertragId = GetPositionRahmenvertragId(bp);
                        if (!rahmenvertragIdList.Contains(posRahmenvertragId))
                        {
                            continue;
                        }
                    }

                    switch (umlageverfahren)
                    {
                        // KeineUmlage skips every line, so the result is empty.
                        case ZkEnum.ZusatzkostenUmlageverfahren.KeineUmlage:
                            continue;
                        case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachGewicht:
                            // Weight allocation tests the article weight from ZusatzkostenDivData,
                            // not the line quantity; an article without weight drops out.
                            decimal gewicht =
                                ZusatzkostenDivData.ArtikelGewichtLME(man, bp.Artikelnummer, bp.AuspraegungsHandle);
                            if (gewicht == 0)
                            {
                                continue;
                            }
                            break;
                        case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachWert:
                            // Value allocation drops only lines whose internal total in own
                            // currency is exactly zero; negative totals stay in.
                            if (bp.GesamtpreisInternEW == 0)
                            {
                                continue;
                            }
                            break;
                        case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEAnzahl:
                        case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEGewicht:
                        case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVELademeter:
                        
                            // The VE methods compute the line's pallet share with mindestgewichtVE
                            // 0, so VE weight uses the gross pallet weight here. A line with a
                            // zero share drops out, whether or not it is a pallet article.
                            decimal veUmlageBasis = CalcBelegPositionVeUmlageBasis(man, bp, umlageverfahren, 0);
                            if (veUmlageBasis == 0)
                            {
                                if (IstPalettenArtikel(man, bp.Artikelnummer))
                                {
                                    // Für Paletten-Positionen darf in diesem Fall keine ZK-Position hinzugefügt werden.
                                }
                            }
                            if (veUmlageBasis == 0)
                            {
                                continue;
                            }
                            break;
                        case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMenge:
                        case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeBasis:
                        case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeVerkauf:
                            // All three quantity methods test MengeBasis, whichever unit
                            // GetUmlageBasisME later reads for them.
                            if (bp.MengeBasis == 0)
                            {
                                continue;
                            }
                            break;
                        default:
                            throw new System.NotSupportedException(Properties.Resources.errUmlageverfahrenX0nichtUnterstuetzt);
                    }

                    bpc.AddWithoutNewHandle(bp);
                }

                return bpc;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sums the line's share of shipping units, gross weight or loading metres across all of
        /// its pallet position references. For each reference, the pallet position is looked up on
        /// the line, then on its document, then through the line's dummy pallet manager. A non-zero
        /// mindestgewichtVE replaces the pallet's gross weight. Methods other than the three VE
        /// ones add nothing and give zero.
        /// </summary>
        internal static decimal CalcBelegPositionVeUmlageBasis(Mandant man, BelegPosition pos, ZkEnum.ZusatzkostenUmlageverfahren umlageverfahren, decimal mindestgewichtVE = 0)
        {
            decimal betrag = new decimal();

            IPalettenManager pm = null;

            try
            {
                // A null provider, or a line without references, gives zero.
                IPalPosReferenceDataProvider dp = GetPalPosReferenceDataProvider();
                if (dp != null)
                {
                    foreach (IPalettePosReference pr in dp.GetPalPosReferencen(man, pos))
                    {
                        // The ?? tries the document when the line itself has no pallet position
                        // for this reference.
                        IPalettePosition ppos = pr.GetPalettePosition(man, pos) ?? pr.GetPalettePosition(man, pos.Parent);
                        if (ppos == null)
                        {
                            // The dummy manager is fetched for the first reference that needs it
                            // and reused for later references in this call.
                            if (pm == null) pm = GetDummyPalettenManager(man, pos);
                            if (pm != null)
                            {
                                // The pallet position is looked up by the shipping unit, document
                                // year and StId held in the reference.
                                ppos = pm.GetPalettePos(pr.Versandeinheit, pr.BelegJahr, pr.StId);
                                if (ppos != null)
                                {
                                    // For VE weight, the base quantity of a dummy pallet position
                                    // is aligned to the reserved stock line. It is raised to the
                                    // reserved quantity for Fremdverbrauch and lowered to it for
                                    // Fremdwareneingang. It is left alone when the reserved
                                    // quantity is zero or less. Example: reserved 10 and pallet 6
                                    // give 10 under Fremdverbrauch, while under Fremdwareneingang
                                    // the 6 stays.
                                    if (umlageverfahren == ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEGewicht)
                                    {
                                        if ((int) pos.Erfassungsart == (int)Erfassungsart.Fremdverbrauch)
                                        {
                                            if (pr.ReservedLagerPos.MengeBasis > decimal.Zero &&
                                                ppos.MengeBasis < pr.ReservedLagerPos.MengeBasis)
                                                ppos.SetMenge(pr.ReservedLagerPos, null);
                                        }
                                        else if ((int) pos.Erfassungsart == (int)Erfassungsart.Fremdwareneingang)
                                        {
                                            if (pr.ReservedLagerPos.MengeBasis > decimal.Zero &&
                                                ppos.MengeBasis > pr.ReservedLagerPos.MengeBasis)
                                                ppos.SetMenge(pr.ReservedLagerPos, null);
                                        }
                                    }
                                }
                            }
                        }

                        // Eingabe per Statiklager erfordert kein Ermitteln einer Paletten-Position
                        if (ppos == null)
                        {
                            continue;
                        }

                        switch (umlageverfahren)
                        {
                            // A non-mixed pallet with at most one position counts as one unit;
                            // otherwise each of its positions gets an equal part. Example: a mixed
                            // pallet with 4 positions gives 0.25, and a non-mixed pallet with 2
                            // positions gives 0.5. A mixed pallet without positions adds nothing.
                            case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEAnzahl:
                                decimal betragVe = decimal.Zero;
                                if (!ppos.ParentPalette.IstMischpalette && ppos.ParentPalette.Positionen.Count <= 1)
                                    betragVe = decimal.One;
                                else if (ppos.ParentPalette.Positionen.Count != 0)
                                    betragVe = decimal.One / ppos.ParentPalette.Positionen.Count;

                                betrag = betrag + betragVe;
                                break;
                            case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEGewicht:
                                decimal betragge = decimal.Zero;
                                // A non-zero mindestgewichtVE is split the same way as gross
                                // weight. Because of the first assignment, a mixed pallet with no
                                // positions still adds the full mindestgewichtVE here, while the
                                // gross-weight path adds zero in that case.
                                if (mindestgewichtVE != 0)
                                {
                                    // simulierte Menge
                                    betragge = mindestgewichtVE;
                                    if (!ppos.ParentPalette.IstMischpalette && ppos.ParentPalette.Positionen.Count <= 1)
                                        betragge = mindestgewichtVE;
                                    else if (ppos.ParentPalette.Positionen.Count != 0)
                                        betragge = mindestgewichtVE / ppos.ParentPalette.Positionen.Count;
                                }
                                else
                                {
                                    // Gross weight is split by position count. Example: 800 kg on
                                    // a mixed pallet with 4 positions gives 200 per reference,
                                    // while the single position on a non-mixed pallet gets all
                                    // 800.
                                    decimal bruttogewicht = ppos.ParentPalette.Bruttogewicht;

                                    if (!ppos.ParentPalette.IstMischpalette && ppos.ParentPalette.Positionen.Count <= 1)
                                        betragge = bruttogewicht;
                                    else if (ppos.ParentPalette.Positionen.Count != 0)
                                        betragge = bruttogewicht / ppos.ParentPalette.Positionen.Count;
                                }
                                betrag = betrag + betragge;
                                break;
                            case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVELademeter:
                                decimal betragld = decimal.Zero;
                                // Without a load carrier the pallet adds no loading metres.
                                // Otherwise Lademeter is split by position count in the same way.
                                if (ppos.ParentPalette.Ladungstraeger != null)
                                {
                                    if (!ppos.ParentPalette.IstMischpalette 
                                        && ppos.ParentPalette.Positionen.Count <= 1)
                                        betragld = ppos.ParentPalette.Ladungstraeger.Lademeter;
                                    else if (ppos.ParentPalette.Positionen.Count != 0)
                                        betragld = ppos.ParentPalette.Ladungstraeger.Lademeter / 
                                            ppos.ParentPalette.Positionen.Count;
                                    
                                    betrag = betrag + betragld;
                                }
                                break;
                        }
                    }
                }

                // Only the local reference is dropped; RemoveDummyPalettenManager is not called
                // here.
                pm = null;

                return betrag;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #region Belegzuordnung

        /// <summary>
        /// Document-type lookups by Kennzeichen and Erfassungsart pass straight through to
        /// ZusatzkostenDivData.
        /// </summary>
        public static ZkEnum.ZusatzkostenBelegartModus GetBelegartZusatzkostenModus(
            Mandant man, string kennzeichen, Erfassungsart erfassungsart)
        {
            return ZusatzkostenDivData.GetBelegartZusatzkostenModus(man, kennzeichen, erfassungsart);
        }

        public static ZkEnum.ZusatzkostenBelegartWirkung GetBelegartZusatzkostenWirkung(
            Mandant man, string kennzeichen, Erfassungsart erfassungsart)
        {
            return ZusatzkostenDivData.GetBelegartZusatzkostenWirkung(man, kennzeichen, erfassungsart);
        }

        public static ZkEnum.ZusatzkostenBelegartRueckstellungenModus GetBelegartZusatzkostenRueckstellungenModus(
            Mandant man, string kennzeichen, Erfassungsart erfassungsart)
        {
            return ZusatzkostenDivData.GetBelegartZusatzkostenRueckstellungenModus(man, kennzeichen, erfassungsart);
        }

        /// <summary>
        /// Creditor checks pass straight through to ZusatzkostenDivData.
        /// </summary>
        public static bool KreditorExists(Mandant man, string kreditor)
        {
            return ZusatzkostenDivData.KreditorExists(man, kreditor);
        }

        public static string KreditorMatchcode(Mandant man, string kreditor)
        {
            return ZusatzkostenDivData.KreditorMatchcode(man, kreditor);
        }

        /// <summary>
        /// Collects the contract ids of all article lines without duplicates; a line without a
        /// contract contributes 0. Example: lines with ids 5, 0 and 5 give the two ids 5 and 0. A
        /// document without article lines gives an empty list.
        /// </summary>
        public static IList<int> GetBelegRahmenvertragIdList(Beleg beleg)
        {
            IList<int> ids = new List<int>();
            foreach (
                BelegPosition bp in
                    beleg.Positionen.Where(p => (Positionstyp)p.Positionstyp == Positionstyp.Artikelposition))
            {
                ids.Add(GetPositionRahmenvertragId(bp));
            }

            IList<int> r = ids.Distinct().ToList();
            return r;
        }

        /// <summary>
        /// A positive contract handle on the line wins. Otherwise the USER_RavID user property is
        /// used if it converts to a positive number, and anything else gives 0. Example: handle 0
        /// with USER_RavID 17 gives 17, and handle 3 gives 3 whatever the property holds.
        /// </summary>
        public static int GetPositionRahmenvertragId(BelegPosition pos)
        {
            int rahmenvertragId = 0;
            if (pos.RahmenvertragsHandle > 0)
                rahmenvertragId = pos.RahmenvertragsHandle;
            else
            {
                // früher wurde die Userdefined-Eigenschaft für die Abwicklung selbst verwendet
                if (pos.UserProperties.Contains("USER_RavID"))
                {
                    // Values that convert to zero or less are ignored, so the result is never
                    // negative.
                    if (ConversionHelper.ToInt32(pos.UserProperties["USER_RavID"].Value) > 0)
                        rahmenvertragId = ConversionHelper.ToInt32(pos.UserProperties["USER_RavID"].Value);
                }
            }

            return rahmenvertragId;
        }

        /// <summary>
        /// A single id is wrapped in a list, so id 0 selects the article lines without any
        /// contract.
        /// </summary>
        internal static IList<BelegPosition> GetBelegPositionenByRahmenvertragId(Beleg beleg, int rahmenvertragId)
        {
            return GetBelegPositionenByRahmenvertragId(beleg, new List<int> { rahmenvertragId });
        }

        internal static IList<BelegPosition> GetBelegPositionenByRahmenvertragId(Beleg beleg, IList<int> rahmenvertragIdList)
        {
            IList<BelegPosition> r = new List<BelegPosition>();
            // Without the SB_RV licence option no lines are returned, whatever ids are given. An
            // empty id list also gives an empty result, which differs from
            // GetBelegPositionenByUmlageverfahren, where an empty list means no filter.
            if (!Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(LicenseOptionsWawi.SB_RV))
                return r;
            if (!rahmenvertragIdList.Any())
                return r;

            foreach (BelegPosition p in
                    beleg.Positionen.Where(p => (Positionstyp)p.Positionstyp == Positionstyp.Artikelposition))
            {
                int posRhmVId = GetPositionRahmenvertragId(p);

                if (rahmenvertragIdList.Contains(posRhmVId))
                    r.Add(p);
            }

            return r;
        }

        /// <summary>
        /// Creates a new items object and fills it from the contract on every call; nothing is
        /// cached.
        /// </summary>
        public static RahmenvertragZusatzkostenItems GetRahmenvertragZusatzkostenItems(Mandant man, RahmenvertragItem rav)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (rav == null) throw new ArgumentNullException("rav");
            RahmenvertragZusatzkostenItems ravZkItems = new RahmenvertragZusatzkostenItems();
            try
            {
                ravZkItems.ReadFromRahmenvertrag(man, rav);
                return ravZkItems;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Throws when no line is found.
        /// </summary>
        public static BelegPosition GetBelegPositionByPosInfo(
            Beleg beleg, ZusatzkostenPositionsInfo posInfo)
        {
            return GetBelegPositionByPosInfo(beleg, posInfo, true);
        }

        /// <summary>
        /// Tries the fields of posInfo in a fixed order: stored key string, collection key,
        /// collection key without new handle plus article number, handle, new handle, and reference
        /// handle. A step succeeds only if exactly one line matches. Two or more matches fall
        /// through to the next step, as does a blank or non-positive field. Example: two lines
        /// sharing a PosKey but with distinct handles are resolved by PosHandle. All lines are
        /// scanned, not only article lines.
        /// </summary>
        public static BelegPosition GetBelegPositionByPosInfo(
            Beleg beleg, ZusatzkostenPositionsInfo posInfo, bool notFoundException)
        {
            BelegPosition bp = null;
            IList<BelegPosition> usableBP = null;

            // 1. GUID als BelegPositionsValue (!)
            if (!string.IsNullOrWhiteSpace(posInfo.PosKeyGuid))
            {
                // A blank PosKeyGuid never gets here, and lines without a key yield the empty
                // string, so unkeyed lines cannot match. The scan creates an empty bag on any line
                // that has none.
                usableBP = beleg.Positionen.Where(p => GetBelegPositionKey(p) == posInfo.PosKeyGuid).ToList();
                if (usableBP.Count == 1)
                    bp = usableBP[0];
                if (bp != null) return bp;
            }

            // 2. nur gültig, wenn die Send-Daten den Schlüssel ordnungsgemäß für das Verfahren der Identifikation verwendet haben,
            if (!string.IsNullOrWhiteSpace(posInfo.PosKey) && posInfo.PosKey != "_0")
            {
                // The key value _0 is skipped along with blank keys, so such keys go on to the
                // later steps.
                usableBP = beleg.Positionen.Where(p => p.CollectionKey == posInfo.PosKey).ToList();
                if (usableBP.Count == 1)
                    bp = usableBP[0];
                if (bp != null) return bp;
            }

            // 3. Auflösung über Send-Daten des abawwDataSend-Objekts, wenn die Schlüssel nicht
            //   ordnungsgemäß versendet wurden, aber die Artikelnummer zum Identifizieren verwendet werden kann
            if (!string.IsNullOrWhiteSpace(posInfo.PosKeyWithoutNewHandle) && !string.IsNullOrWhiteSpace(posInfo.Artikelnummer))
            {
                // 1.2 GetPositionen()[CollectionKeyWithoutNewHandle + Artikelnummer] 
                usableBP = beleg.Positionen.Where(p =>
                    p.CollectionKeyWithoutNewHandle == posInfo.PosKeyWithoutNewHandle 
                    && p.Artikelnummer == posInfo.Artikelnummer).ToList();
                if (usableBP.Count == 1)
                    bp = usableBP[0];
                if (bp != null) return bp;
            }

            // 4. Auflösung über vorhandene Handles
            if (posInfo.PosHandle > 0)
            {
                // 2. GetPositionen()[handle]
                usableBP = beleg.Positionen.Where(p => p.GetHandleOrHandleNew() == posInfo.PosHandle).ToList();
                if (usableBP.Count == 1)
                    bp = usableBP[0];
                if (bp != null) return bp;
            }

            if (posInfo.PosHandleNew > 0)
            {
                // 3. GetPositionen()[handle_new]
                usableBP = beleg.Positionen.Where(p => p.GetHandleOrHandleNew() == posInfo.PosHandleNew).ToList();
                if (usableBP.Count == 1)
                    bp = usableBP[0];
                if (bp != null) return bp;
            }

            // 5. HandleReferenz referenzHandle
            if (posInfo.PosHandleReferenz > 0)
            {
                // 4. GetPositionen()[].HandleReferenz referenzHandle
                usableBP = beleg.Positionen.Where(p => p.HandleReferenz == posInfo.PosHandleReferenz).ToList();
                if (usableBP != null && usableBP.Count == 1)
                    bp = usableBP[0];
                if (bp != null) return bp;
            }

            if (posInfo.PosHandleReferenz > 0
                && posInfo.PosHandle == 0 && posInfo.PosHandleNew == 0)
            {
                // bei verknüpften Schritten im Zusammenhang mit der Auflösung Sachnummer 
                //  sind die letzten drei Tests meistens orientierungslos, da mehr versendet
                //  wird, als der VelveNex-Kern zuläßt (z.B. für den WE-Lieferschein 
                //  wird kein Handle am AbawwPosition gesetzt),
                //  deshalb ist die Hierarchie der Tests bedingt korrekt!!!
                //  Dies hier ist ein Sonderfall für ZK-Bearbeitung, 
                //  die die Erfassung von weiteren AbawwPosition-Objekten verursacht)
            }

            // 6. nichts gefunden - Exception-Verhalten
            if (notFoundException)
                throw new Renlarex.OfficeLine.Shared.OfficeLineException(25020, "Belegposition konnte nicht ermittelt werden.");
            // Reached only when notFoundException is false; otherwise OfficeLineException 25020 is
            // thrown.
            return null;
        }

        #region SecurityApp

        /// <summary>
        /// Returns false and copies the licence state into beleg.Errors when a needed licence
        /// fails, and returns true when every needed licence passes. silent is handed on to
        /// LicenseProvider.LicValid. Up to two licences are checked: price calculation when any
        /// cost has KeineZuordnung, and Belegzuordnung when any of steps 1 to 5 finds a reason.
        /// Example: one cost with KeineZuordnung and one with another Zuordnungsart checks both.
        /// </summary>
        public static bool ValidateLicense(Mandant man, Beleg beleg, bool silent)
        {
            try
            {
                // Creates and stores an empty cost collection when none exists, so the check
                // itself can add state to the document. With no costs, steps 0 and 3 never fire.
                ZusatzkostenCollection zkColl = GetBelegZusatzkosten(man, beleg);

                // Set by the first step that finds a need for the Belegzuordnung licence; once it
                // is true, the later steps are skipped.
                bool benoetigteLizenzUndefiniert = false;

                //  Schritt 0
                //  Ausnahme: keine Zuordnungsart für die Preiskalkulation
                if (zkColl.Any(p => p.ZusatzkostenArt.Zuordnungsart == ZkEnum.ZusatzkostenZuordnungsarten.KeineZuordnung))
                {
                    var appState = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();
                    if (!LicenseProvider.LicValid(man, ZkEnum.SecurityApps.SecurityAppZusatzkostenPreiskalkulation, silent, ref appState))
                    {
                        appState.CopyTo(beleg.Errors);
                        return false;
                    }
                }

                //  Schritt 1
                //  (!!!)Ausnahme: Chargenwirkung des Belegs, 
                //  dabei wird auf die Information zur PPS-Zuordnung verzichtet
                //  Achtung, Ausnahme gilt nicht im Fall direkter Mengenoperationen gebuchter Zusatzkosten
                if (BelegZuordnungChargeHelper.HatBelegBelegZuordnungChargen(man, beleg))
                    benoetigteLizenzUndefiniert = true;

                //  Schritt 2
                //  Ausnahme: PPS-Wirkung des Belegs
                if (!benoetigteLizenzUndefiniert)
                    if (BelegZuordnungPpsHelper.HatBelegBelegZuordnungPps(man, beleg))
                        benoetigteLizenzUndefiniert = true;

                //  Schritt 3
                //  Zuordnungsart für alle Zuordnungen
                if (!benoetigteLizenzUndefiniert)
                {
                    if (zkColl.Any(p => p.ZusatzkostenArt.Zuordnungsart != ZkEnum.ZusatzkostenZuordnungsarten.KeineZuordnung))
                    {
                        benoetigteLizenzUndefiniert = true;
                    }
                }

                //  Schritt 4
                //  Pos-Uniqs-Überprüfung bzgl. SB, RV, DE - je Position als Handle oder als String
                //  ZusatzkostenReferenzErfassung-Objekte vorhanden?
                if (!benoetigteLizenzUndefiniert)
                {
                    // The helper is checked for before it is fetched, so no helper is created just
                    // for this test.
                    if (BelegHatZusatzkostenBelegReferenzenHelper(beleg))
                    {
                        BelegReferenzenHelper zkBelegReferenzenHelper = GetZusatzkostenBelegReferenzenHelper(man, beleg);
                        if (zkBelegReferenzenHelper.ZkReferenzErfassungCollection.Any())
                            benoetigteLizenzUndefiniert = true;
                    }
                }

                //  Schritt 5
                //  ZusatzkostenReferenzErfassung-Objekte jeder Position vorhanden?
                if (!benoetigteLizenzUndefiniert)
                {
                    // Only article lines that already hold a helper are visited, and the loop
                    // stops at the first helper with entries.
                    foreach (BelegPosition pos in beleg.Positionen.Where(p => (Positionstyp)p.Positionstyp == Positionstyp.Artikelposition && PositionHatZusatzkostenBelegReferenzenHelper(p)))
                    {
                        BelegReferenzenHelper zkBelegReferenzenHelper = GetZusatzkostenBelegReferenzenHelper(man, pos);
                        if (zkBelegReferenzenHelper.ZkReferenzErfassungCollection.Any())
                        {
                            benoetigteLizenzUndefiniert = true;
                            break;
                        }
                    }
                }

                if (benoetigteLizenzUndefiniert)
                {
                    // 1. Direkt-Erfassung von Zusatzkosten (Preiskalkulation)
                    // 2. Bearbeitung von Belegzuordnungen (Belegzuordnung per Sachnummer)
                    var appState = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();
                    if (!LicenseProvider.LicValid(man, ZkEnum.SecurityApps.SecurityAppZusatzkostenBelegzuordnung, silent, ref appState))
                    {
                        appState.CopyTo(beleg.Errors);
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                // A null beleg arrives here as the ArgumentNullException from
                // GetBelegZusatzkosten; the null check keeps the error list out of that case.
                TraceLog.LogException(ex);
                if (beleg != null) beleg.Errors.AppendException(ex);
                throw;
            }
        }


        #endregion

        #region Variablen/funktionen überarbeiten

        /// <summary>
        /// Joins messages for display. A single message is returned as is. Otherwise up to eight
        /// are listed, one per line with a -&gt; prefix, and und weitere is appended when there are
        /// more. Example: ten messages give eight lines plus und weitere, and an empty list gives
        /// the empty string.
        /// </summary>
        public static string GetInfoMessageSummary(IList<string> infoMessageList)
        {
            StringBuilder sb = new StringBuilder();
            // A single message gets no prefix, so one message and two messages are formatted
            // differently.
            if (infoMessageList.Count == 1)
                return infoMessageList[0];
            else
            {
                for (int i = 0, iMax = Math.Min(8, infoMessageList.Count); i < iMax; ++i)
                {
                    if (i > 0) sb.Append(Environment.NewLine);
                    sb.AppendFormat("-> {0}", infoMessageList[i]);
                }
                if (infoMessageList.Count > 8)
                {
                    sb.Append(Environment.NewLine);
                    sb.Append("und weitere");
                }
                return sb.ToString();
            }
        }

        #endregion
        #endregion
    }
}
