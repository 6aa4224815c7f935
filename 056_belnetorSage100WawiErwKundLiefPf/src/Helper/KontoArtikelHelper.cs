using Renlarex.OfficeLine.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Entities;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.GARRITIX;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper
{
    /// <summary>
    /// Holds no state of its own: every method works on the Mandant and items passed in, and
    /// several write back into those items (Land, KtoGruppe, article group range, Selektivitaet,
    /// ModusItem, IstBetroffen, ArtikelVariante), so callers see these changes afterwards.
    /// </summary>
    public static class KontoArtikelHelper
    {
        /// <summary>
        /// Returns the other active rules that conflict with item; exceptId keeps the item's own
        /// record out of the search. With uebersteuerteDaten true the result holds rules that item
        /// overrides, with false the rules that override item; addExplicitGesperrt also brings in
        /// blocking rules paired with other modes. An inactive item or an empty search gives an
        /// empty list, and a mode code with no definition throws OfficeLineException.
        /// </summary>
        public static IEnumerable<KontoArtikelItem> GetListFreigabeUnwirksam(Mandant man, int? exceptId, KontoArtikelItem item, bool uebersteuerteDaten, bool addExplicitGesperrt)
        {
            try
            {
                List<KontoArtikelItem> kontoArtikelListResult = new List<KontoArtikelItem>();

                // An inactive rule takes part in no conflict, so nothing is looked up for it.
                if (!item.Aktiv)
                {
                    return kontoArtikelListResult;
                }

                // Completing the item first gives the search its derived country, account group
                // and article group, and sets the item's Selektivitaet used by the filters below.
                FillUpDetails(man, item);

                // The group list starts with the item's own Landgruppe (0 when null) and then adds
                // every group the country belongs to; for example, Landgruppe null and a country
                // in groups 3 and 7 gives [0, 3, 7].
                var landgruppen = new List<int>() { item.Landgruppe.GetValueOrDefault() };
                if (!string.IsNullOrWhiteSpace(item.Land))
                {
                    var lstGruppenItem = StammdatenData.GetLaendergruppen(man, item.Land);

                    if (lstGruppenItem != null)
                        landgruppen.AddRange(lstGruppenItem.Select(l => l.LandgruppeId).ToArray());
                }

                // The mode is read only when the caller has not already resolved it; the second
                // check throws when the mode code matches no definition.
                if (item.ModusItem == null)
                {
                    ReadKontoArtikelModus(man, item, null);
                }

                if (item.ModusItem == null)
                {
                    var errorDescription = string.Format(Properties.Resources.Modus_X0_fuer_KontoArtikel_nicht_definiert, item.Modus);
                    throw new OfficeLineException(25020, errorDescription);
                }

                // Active rules are searched as of today's date, and the list is put in Id order
                // before the details are filled in.
                var list = KontoArtikelData.GetListIntern(man, exceptId, item.KtoArt, landgruppen.ToArray(), item.Land, item.KtoGruppe, item.Kto, item.ArtikelgruppeVon, item.ArtikelgruppeBis, item.Artikelnummer, item.AuspraegungId, null, item.DatumVon, item.DatumBis, item.Unbefristet, DateTime.Now.Date, true, uebersteuerteDaten)
                                    .OrderBy(a => a.Id)
                                    .ToList();

                if (!list.Any())
                {
                    return kontoArtikelListResult;
                }

                // Each candidate is completed the same way as item, so its Selektivitaet can be
                // compared with item's.
                foreach (var kontoArtikel in list)
                {
                    FillUpDetails(man, kontoArtikel);
                }

                // One mode list is read for all candidates; if any stay unresolved, the distinct
                // unknown codes are joined with ", " into a single error, e.g. two bad codes give
                // "A, B".
                ReadKontoArtikelModus(man, list);
                var modesWithoutModusItem = list.Where(p => p.ModusItem == null).ToList();
                if (modesWithoutModusItem.Any())
                {
                    var modii = modesWithoutModusItem.Select(p => p.Modus).Distinct().ToList();
                    var errorDescription = string.Format(Properties.Resources.Modus_X0_fuer_KontoArtikel_nicht_definiert, string.Join(", ", modii));
                    throw new OfficeLineException(25020, errorDescription);
                }

                // The item's selectivity is set again here, and it is the value the filters at the
                // end compare against.
                item.Selektivitaet = item.CalculateSelektivitaet();

                if (!list.Any())
                {
                    return kontoArtikelListResult;
                }

                var listUnwirksamFreigaben = new List<KontoArtikelItem>();

                // Most selective rules come first; ties are broken by the criteria values in
                // descending order, which fixes the order of entries in the returned list.
                list = list.OrderByDescending(p => p.Selektivitaet)
                    .ThenByDescending(p => p.Artikelnummer)
                    .ThenByDescending(p => p.ArtikelgruppeVon)
                    .ThenByDescending(p => p.ArtikelgruppeBis)
                    .ThenByDescending(p => p.Kto)
                    .ThenByDescending(p => p.KtoGruppe)
                    .ThenByDescending(p => p.Land)
                    .ThenByDescending(p => p.Landgruppe)
                    .ToList();

                // When item's mode allows entry (a release), its conflicts are blocking rules;
                // when item blocks, its conflicts are releasing rules.
                if (item.ModusItem.ErfassungZulaessig)
                {
                    // isInfo true returns the blocking complementary rules paired with item's mode
                    // without the selectivity filtering.
                    var gesperrtExplicit = GetGesperrtExplicit(man, list, true, item);

                    if (gesperrtExplicit.Any())
                        kontoArtikelListResult.AddRange(gesperrtExplicit);

                    // Blocking rules paired with other modes are added to the result and also kept
                    // in listUnwirksamFreigaben, so they can be restored after the selectivity
                    // filter removes them.
                    if (addExplicitGesperrt)
                    {
                        var gesperrtExplicitAndere = GetGesperrtExplicitAndere(man, list, true, item);

                        if (gesperrtExplicitAndere.Any())
                        {
                            kontoArtikelListResult.AddRange(gesperrtExplicitAndere);
                            // andere gesperrt (Artikel ist Untermenge) nur kurz merken um in Folge die Liste zu filtern
                            listUnwirksamFreigaben.AddRange(gesperrtExplicitAndere);
                        }
                    }

                    // General blocking rules count only when item's own mode is one of the general
                    // modes.
                    if (KontoArtikelModusData.IstModusAllgemein(man, item.Modus))
                    {
                        var gesperrtAllgemein = GetGesperrtAllgemein(man, list, true);

                        if (gesperrtAllgemein.Any())
                            kontoArtikelListResult.AddRange(gesperrtAllgemein);
                    }
                }
                else
                {
                    // Releasing complementary rules whose mode equals item's ModusZulaessig are
                    // the conflicts of a blocking item.
                    var freigegebenExplicit = GetFreigegebenExplicit(man, list, item, true);

                    if (freigegebenExplicit.Any())
                        kontoArtikelListResult.AddRange(freigegebenExplicit);

                    if (KontoArtikelModusData.IstModusAllgemein(man, item.Modus))
                    {
                        var freigegebenAllgemein = GetFreigegebenAllgemein(man, list, true);

                        if (freigegebenAllgemein.Any())
                            kontoArtikelListResult.AddRange(freigegebenAllgemein);
                    }
                }

                if (kontoArtikelListResult.Any())
                {
                    // Worked example with item selectivity 3: overriding and item releases keeps
                    // 1, 2, 3; overriding and item blocks keeps 1, 2; overridden and item releases
                    // keeps 3 and above; overridden and item blocks keeps 4 and above.
                    if (uebersteuerteDaten)
                    {
                        if (item.ModusItem.ErfassungZulaessig)
                            // übersteuert freigegebene Datensätze inkl. gleicher Spezifität (jeweils die zuletzt angelegten)
                            kontoArtikelListResult = kontoArtikelListResult.Where(p => p.Selektivitaet <= item.Selektivitaet).ToList();
                        else
                            // übersteuert freigegebene Datensätze exkl. gleicher Spezifität (jeweils die zuletzt angelegten)
                            kontoArtikelListResult = kontoArtikelListResult.Where(p => p.Selektivitaet < item.Selektivitaet).ToList();
                    }
                    else
                    {
                        if (item.ModusItem.ErfassungZulaessig)
                        {
                            // jene sind unwirksam / ignoriert die die gleiche Spezifität haben
                            kontoArtikelListResult = kontoArtikelListResult.Where(p => p.Selektivitaet >= item.Selektivitaet).ToList();
                            // jene sind wirksam auf jeden Fall *inkl gleiche Spezifität (Speziallfall Artikel ist Untermenge und andere gesperrt)
                            if (listUnwirksamFreigaben.Any())
                            {
                                // Blocking rules of other modes count in any case, so each one the
                                // >= filter dropped is put back, and the Contains check avoids
                                // adding one that is still in the list.
                                listUnwirksamFreigaben.ForEach(p =>
                                {
                                    if (!kontoArtikelListResult.Contains(p))
                                        kontoArtikelListResult.Add(p);
                                });
                            }
                        }
                        else
                            // jene sind unwirksam / ignoriert die die gleiche Spezifität haben
                            kontoArtikelListResult = kontoArtikelListResult.Where(p => p.Selektivitaet > item.Selektivitaet).ToList();
                    }
                }

                return kontoArtikelListResult;
            }
            catch (Exception ex)
            {
                // Every public entry point here logs the exception and rethrows it with throw, so
                // the original stack trace reaches the caller.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns the rules whose mode is a general blocking mode. With isInfo true all of them
        /// are returned; otherwise a blocking rule is dropped when any general releasing rule in
        /// the list is more selective, e.g. a block of selectivity 2 next to a release of
        /// selectivity 5 is dropped.
        /// </summary>
        private static IList<KontoArtikelItem> GetGesperrtAllgemein(Mandant man, IList<KontoArtikelItem> kontoArtikelList, bool isInfo)
        {
            var modesGesperrtAllg = KontoArtikelModusData.GetListAllgemein(man)
                                        .Where(a => !a.ErfassungZulaessig)
                                        .Select(p => p.Modus);

            // Rules whose mode was not resolved never match here.
            IList<KontoArtikelItem> gesperrt = kontoArtikelList.Where(p => p.ModusItem != null && modesGesperrtAllg.Contains(p.Modus)).ToList();

            if (gesperrt.Any())
            {
                var modesFreigebenAllg = KontoArtikelModusData.GetListAllgemein(man)
                                            .Where(a => a.ErfassungZulaessig)
                                            .Select(p => p.Modus);

                var listSubFreigaben = kontoArtikelList.Where(p => p.ModusItem != null && modesFreigebenAllg.Contains(p.Modus))
                    .ToList();

                // With isInfo the list is returned before the comparison against the releasing
                // rules.
                if (isInfo)
                    return gesperrt;

                var filteredGesperrt = gesperrt.Where(g => !(listSubFreigaben.Any(f => f.Selektivitaet > g.Selektivitaet)))
                    .ToList();

                return filteredGesperrt;
            }
            else
                return new List<KontoArtikelItem>();
        }

        /// <summary>
        /// Blocking complementary rules paired with item's mode, or every blocking complementary
        /// rule when item is null.
        /// </summary>
        private static IList<KontoArtikelItem> GetGesperrtExplicit(Mandant man, IList<KontoArtikelItem> kontoArtikelList, bool isInfo, KontoArtikelItem item = null)
        {
            return GetGesperrtExplicitSub(man, kontoArtikelList, isInfo, false, item);
        }

        /// <summary>
        /// Blocking complementary rules paired with a mode other than item's; item is required
        /// here.
        /// </summary>
        private static IList<KontoArtikelItem> GetGesperrtExplicitAndere(Mandant man, IList<KontoArtikelItem> kontoArtikelList, bool isInfo, KontoArtikelItem item = null)
        {
            return GetGesperrtExplicitSub(man, kontoArtikelList, isInfo, true, item);
        }

        /// <summary>
        /// A complementary mode that does not allow entry is a block, and its ModusZulaessig names
        /// the releasing mode it is paired with. andereModi true keeps blocks paired with a mode
        /// other than item.Modus, false keeps blocks paired with item.Modus, and false with no item
        /// keeps every block.
        /// </summary>
        private static IList<KontoArtikelItem> GetGesperrtExplicitSub(Mandant man, IList<KontoArtikelItem> kontoArtikelList, bool isInfo, bool andereModi, KontoArtikelItem item = null)
        {
            // The "other modes" comparison needs item.Modus, so a missing item is rejected before
            // any lookup.
            if (andereModi && item == null)
                throw new ArgumentNullException("item");

            var modesGesperrtExplicit = KontoArtikelModusData.GetListKomplementaer(man)
                                        .Where(a => !a.ErfassungZulaessig)
                                        .Select(p => p.Modus);

            var gesperrt = kontoArtikelList.Where(p => p.ModusItem != null && modesGesperrtExplicit.Contains(p.Modus)).ToList();

            if (andereModi)
            {
                // A null ModusZulaessig is compared as 0, so such a block counts as paired with
                // mode 0.
                gesperrt = gesperrt.Where(p => p.ModusItem != null
                    && p.ModusItem.ModusZulaessig.GetValueOrDefault() != item.Modus).ToList();
            }
            else
            {
                if (item != null)
                {
                    gesperrt = gesperrt.Where(p => p.ModusItem != null
                        && p.ModusItem.ModusZulaessig.GetValueOrDefault() == item.Modus).ToList();
                }
            }

            // With isInfo the blocks are returned before their paired releases are weighed.
            if (isInfo)
                return gesperrt;

            if (gesperrt.Any())
            {
                // The distinct releasing modes that the remaining blocks are paired with.
                var modesGesperrtFreigeben = gesperrt.Select(a => a.ModusItem.ModusZulaessig.GetValueOrDefault()).Distinct().ToList();

                // Releases in the list that allow entry and belong to one of those paired modes.
                var listSubFreigaben = kontoArtikelList.Where(p => p.ModusItem != null
                                                                && p.ModusItem.ErfassungZulaessig
                                                                && modesGesperrtFreigeben.Contains(p.Modus))
                    .ToList();

                // A block stays unless a release of its own paired mode is more selective; e.g. a
                // block of selectivity 2 paired with mode M next to releases of M with selectivity
                // 1 and 4 is dropped because 4 > 2.
                var filteredGesperrt = gesperrt.Where(g => !listSubFreigaben.Any(f => f.Modus == g.ModusItem.ModusZulaessig.GetValueOrDefault())
                                                        || !(listSubFreigaben.Any(f => f.Modus == g.ModusItem.ModusZulaessig.GetValueOrDefault() && f.Selektivitaet > g.Selektivitaet)))
                    .ToList();

                return filteredGesperrt;
            }
            else
                return new List<KontoArtikelItem>();
        }

        /// <summary>
        /// Returns the rules whose mode is a general releasing mode; without isInfo it also
        /// requires the rule's own ModusItem to allow entry.
        /// </summary>
        private static IList<KontoArtikelItem> GetFreigegebenAllgemein(Mandant man, IList<KontoArtikelItem> kontoArtikelList, bool isInfo)
        {
            var modesFreigebenAllg = KontoArtikelModusData.GetListAllgemein(man)
                                        .Where(a => a.ErfassungZulaessig)
                                        .Select(p => p.Modus);

            IList<KontoArtikelItem> freigegeben = kontoArtikelList.Where(p => p.ModusItem != null && modesFreigebenAllg.Contains(p.Modus)).ToList();
            if (isInfo)
                return freigegeben;
            else
            {
                var filteredFreigegeben = kontoArtikelList.Where(p => p.ModusItem != null && p.ModusItem.ErfassungZulaessig && modesFreigebenAllg.Contains(p.Modus))
                                            .ToList();

                return filteredFreigegeben;
            }

        }

        /// <summary>
        /// Returns the releasing complementary rules in Id order; with item given, only those whose
        /// mode equals item's ModusZulaessig, and none when item's mode is not resolved.
        /// </summary>
        private static IList<KontoArtikelItem> GetFreigegebenExplicit(Mandant man, IList<KontoArtikelItem> kontoArtikelList, KontoArtikelItem item, bool isInfo)
        {
            var modesFreigebenExplicit = KontoArtikelModusData.GetListKomplementaer(man)
                                        .Where(a => a.ErfassungZulaessig)
                                        .Select(p => p.Modus);

            IList<KontoArtikelItem> freigegeben = kontoArtikelList.Where(p => p.ModusItem != null && modesFreigebenExplicit.Contains(p.Modus)).OrderBy(p => p.Id).ToList();

            if (item != null)
            {
                freigegeben = freigegeben.Where(p => item.ModusItem != null && p.Modus == item.ModusItem.ModusZulaessig.GetValueOrDefault()).ToList();
            }

            if (freigegeben.Any())
                return freigegeben;
            else
                return new List<KontoArtikelItem>();
        }

        /// <summary>
        /// Checks the plain field rules first and returns false with a message on the first one
        /// that fails. After that, the GARRITIX hook "belnetorErwKundLiefPflegeKontoArtikelValidate" can
        /// reject the record and supply the message.
        /// </summary>
        public static bool Validate(Mandant man, bool isRecordInsert, KontoArtikelItem kontoArtikel, out string meldung)
        {
            try
            {
                meldung = string.Empty;

                if (string.IsNullOrEmpty(kontoArtikel.KtoArt))
                {
                    meldung = "Kontoart ist leer.";
                    return false;
                }

                if (kontoArtikel.KtoArt != "D" && kontoArtikel.KtoArt != "K")
                {
                    meldung = string.Format(Properties.Resources.Kontoart_X0_ungueltig_Zulaessige_Werte_D_oder_K, kontoArtikel.KtoArt);
                    return false;
                }

                // DateTime.MinValue counts as "not set", so the range is checked only when both
                // dates are set, e.g. 10 March to 1 March fails, 10 March with no end date passes.
                if (kontoArtikel.DatumVon > DateTime.MinValue &&
                    kontoArtikel.DatumBis > DateTime.MinValue &&
                    kontoArtikel.DatumVon > kontoArtikel.DatumBis)
                {
                    meldung = Properties.Resources.DatumVon_groesser_DatumBis;
                    return false;
                }

                // An open-ended rule may not carry an end date at the same time.
                if (kontoArtikel.Unbefristet &&
                   kontoArtikel.DatumBis > DateTime.MinValue)
                {
                    meldung = Properties.Resources.Nur_Unbefristet_oder_DatumBis_zulaessig;
                    return false;
                }

                // The email notification flag needs a recipient address.
                if (kontoArtikel.MeldungModus.HasFlag(Konstanten.KontoArtikelMeldungModes.EMailVersand) &&
                    string.IsNullOrEmpty(kontoArtikel.MeldungEmailAdresse))
                {
                    meldung = Properties.Resources.Email_Adresse_Leer;
                    return false;
                }

                // When no handler runs for the hook, the record stays valid and the message stays
                // empty.
                var result = true;

                // The context carries the record and whether it is an insert to the handler, which
                // reports back through IsValid and Errors.
                var context = new GarritixContextKontoArtikelValidate(kontoArtikel, true, isRecordInsert);
                if (man.ExecuteGARRITIX("belnetorErwKundLiefPflegeKontoArtikelValidate", context))
                {
                    if (!context.IsValid)
                        result = false;

                    // When the GARRITIX handler runs, its error summary replaces the message even if
                    // the record is valid.
                    meldung = context.Errors.GetDescriptionSummary();
                }

                return result;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns false with a warning only when an equal record exists and GetItemInfoText can
        /// describe it; a duplicate with no filled criteria yields an empty text and passes.
        /// </summary>
        public static bool ValidateDuplicate(Mandant man, bool isRecordInsert, KontoArtikelItem kontoArtikel, out string warnung)
        {
            try
            {
                warnung = string.Empty;

                if (KontoArtikelData.ItemExists(man, kontoArtikel))
                {
                    // Up to two criteria describe the record in the warning.
                    string text = KontoArtikelHelper.GetItemInfoText(man, kontoArtikel, 2);
                    if (!string.IsNullOrEmpty(text))
                    {
                        warnung = string.Format(Properties.Resources.Datensatz_fuer_X0_bereits_vorhanden, text);
                        return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Always returns true: conflicts only produce a warning text and a stored validation
        /// result, and never block the save.
        /// </summary>
        public static bool ValidateFreigabe(Mandant man, int erfassungsId, bool isRecordInsert, KontoArtikelItem kontoArtikel, bool uebersteuerteDaten, bool addExplicitGesperrt, out string warnung)
        {
            try
            {
                warnung = string.Empty;

                // The record's own Id is excluded, so it does not show up as conflicting with
                // itself.
                var list = GetListFreigabeUnwirksam(man, kontoArtikel.Id, kontoArtikel, uebersteuerteDaten, addExplicitGesperrt).ToList();

                if (list.Any())
                {
                    var text = GetItemInfoText(man, kontoArtikel, 2);
                    // The message depends on the direction and carries the number of conflicting
                    // records, e.g. 3 records that this one overrides.
                    if (uebersteuerteDaten)
                        warnung = string.Format(Properties.Resources.Datensatz_X0_kann_X1_Werte_uebersteuern, text, list.Count());
                    else
                        warnung = string.Format(Properties.Resources.Datensatz_X0_kann_von_X1_Werten_uebersteuert_werden, text, list.Count());

                    // Account type K is stored as a supplier document, anything else as a customer
                    // document.
                    var erfassungsart = kontoArtikel.KtoArt == "K"
                        ? Erfassungsart.Lieferantenbeleg
                        : Erfassungsart.Kundenbeleg;

                    // The edited record is appended so the stored id list contains it next to its
                    // conflicts, with its Id marked as the selected one.
                    list.Add(kontoArtikel);
                    InsertValidationResults(man, erfassungsId, erfassungsart, kontoArtikel, list);
                }

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns true when the mode does not use permissions. Otherwise the user's groups and the
        /// mode's rights rows are compared without regard to case, and the user passes only when at
        /// least one row matches and every matching row has Aendern true.
        /// </summary>
        public static bool ValidateBerechtigungen(Mandant man, bool isRecordInsert, KontoArtikelItem kontoArtikel, out string meldung)
        {
            try
            {
                meldung = string.Empty;

                if (kontoArtikel.ModusItem == null)
                {
                    // The mode is resolved on demand; a code that stays unresolved throws.
                    ReadKontoArtikelModus(man, new List<KontoArtikelItem>() { kontoArtikel });
                }

                if (kontoArtikel.ModusItem == null)
                {
                    var errorDescription = string.Format(Properties.Resources.Modus_X0_fuer_KontoArtikel_nicht_definiert, kontoArtikel.Modus);
                    throw new OfficeLineException(25020, errorDescription);
                }

                if (!kontoArtikel.ModusItem.MitBerechtigungen)
                    return true;

                // Group names are upper-cased here and the row names below, so "Vertrieb" and
                // "VERTRIEB" match.
                var groups = UserData.GetBenutzergruppen(man, man.Benutzer.Name).ToList();
                for (int i = 0; i < groups.Count; i++)
                {
                    groups[i] = groups[i].ToUpperInvariant();
                }

                var list = KontoArtikelModusRechteData.GetList(man, kontoArtikel.Modus, true).ToList();

                list = list.Where(p => groups.Contains(p.BenutzerGruppe.ToUpperInvariant())).ToList();

                // Starts as not allowed, so a user with no matching row is refused.
                bool? aendern = false;

                if (list.Any())
                {
                    // For example, groups A and B with rows A (Aendern true) and B (Aendern false)
                    // are refused, since all matching rows must allow changes.
                    if (list.All(p => p.Aendern == true))
                        aendern = true;
                }

                if (aendern != true)
                {
                    meldung = string.Format(Properties.Resources.Keine_Berechtigung_fuer_X0,
                        "'" + kontoArtikel.ModusItem.Bezeichnung + "'");
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Builds a comma-separated text of at most maxAnz filled criteria in a fixed order:
        /// article with variant, group from, group to, account, account group, country, country
        /// group. For example, with maxAnz 2 and an article, account and country set, the text
        /// names the article and the account only.
        /// </summary>
        private static string GetItemInfoText(Mandant man, KontoArtikelItem kontoArtikel, short maxAnz)
        {
            string info;
            string res = string.Empty;
            short anz = 0;

            if ((anz < maxAnz) && (!String.IsNullOrEmpty(kontoArtikel.Artikelnummer)))
            {
                // The variant text is looked up once and stored on the item when it has a variant
                // id but no text yet.
                if (kontoArtikel.AuspraegungId.GetValueOrDefault() != default(int)
                    && String.IsNullOrWhiteSpace(kontoArtikel.ArtikelVariante))
                {
                    kontoArtikel.ArtikelVariante = man.WawiMethods.GetArtikelVariantenText(kontoArtikel.AuspraegungId.GetValueOrDefault());
                }

                info = "Artikel '" + kontoArtikel.Artikelnummer + "'";
                if (!String.IsNullOrWhiteSpace(kontoArtikel.ArtikelVariante))
                    info += " (" + kontoArtikel.ArtikelVariante + ")";

                if (!String.IsNullOrWhiteSpace(res))
                    res += ", ";
                res += info;
                anz++;
            }

            if ((anz < maxAnz) && (!String.IsNullOrEmpty(kontoArtikel.ArtikelgruppeVon)))
            {
                info = "Artikelgruppe von'" + kontoArtikel.ArtikelgruppeVon + "'";
                if (!String.IsNullOrWhiteSpace(res))
                    res += ", ";
                res += info;
                anz++;
            }

            if ((anz < maxAnz) && (!String.IsNullOrEmpty(kontoArtikel.ArtikelgruppeBis)))
            {
                info = "Artikelgruppe bis'" + kontoArtikel.ArtikelgruppeBis + "'";
                if (!String.IsNullOrWhiteSpace(res))
                    res += ", ";
                res += info;
                anz++;
            }

            if ((anz < maxAnz) && (!string.IsNullOrEmpty(kontoArtikel.Kto)))
            {
                // Account type K, in any case, is named as supplier, every other type as customer.
                info = String.Equals(kontoArtikel.KtoArt, "K", StringComparison.InvariantCultureIgnoreCase)
                    ? "Lieferant '" + kontoArtikel.Kto + "'"
                    : "Kunde '" + kontoArtikel.Kto + "'";

                if (!String.IsNullOrWhiteSpace(res))
                    res += ", ";
                res += info;
                anz++;
            }

            if ((anz < maxAnz) && (!string.IsNullOrEmpty(kontoArtikel.KtoGruppe)))
            {
                info = String.Equals(kontoArtikel.KtoArt, "K", StringComparison.InvariantCultureIgnoreCase)
                    ? "Lieferantengruppe '" + kontoArtikel.KtoGruppe + "'"
                    : "Kundengruppe '" + kontoArtikel.KtoGruppe + "'";

                if (!String.IsNullOrWhiteSpace(res))
                    res += ", ";
                res += info;
                anz++;
            }

            if ((anz < maxAnz) && (!String.IsNullOrEmpty(kontoArtikel.Land)))
            {
                info = "Land '" + kontoArtikel.Land + "'";
                if (!String.IsNullOrWhiteSpace(res))
                    res += ", ";
                res += info;
                anz++;
            }

            // The group's name is shown when it can be read, otherwise its number.
            if ((anz < maxAnz) && (kontoArtikel.Landgruppe.GetValueOrDefault() > 0))
            {
                LaendergruppenItem lgrp = LaendergruppenData.GetItem(man, kontoArtikel.Landgruppe.GetValueOrDefault());

                info = lgrp != null
                    ? "Landgruppe '" + lgrp.Gruppe + "'"
                    : String.Format("Landgruppe '{0}'", kontoArtikel.Landgruppe);

                if (!String.IsNullOrWhiteSpace(res))
                    res += ", ";
                res += info;
            }

            return res;
        }

        /// <summary>
        /// Same check without the scheduled-task flag, so email creation stays possible.
        /// </summary>
        public static bool CheckBelegKontoArtikel(Mandant man, Beleg beleg, bool useLiefermenge, ApplicationStateInfo errors)
        {
            return CheckBelegKontoArtikel(man, beleg, useLiefermenge, errors, false);
        }

        /// <summary>
        /// Returns true when the document type is not subject to the check. Otherwise article
        /// positions are checked in order, the first rejected position stops the loop, and the
        /// method then returns false.
        /// </summary>
        public static bool CheckBelegKontoArtikel(Mandant man, Beleg beleg, bool useLiefermenge, ApplicationStateInfo errors, bool istGeplanteAufgabe)
        {
            try
            {
                if (!BasicFunctions.BelegartMitKundenLieferantenArtikelPruefen(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart))
                    return true;

                var isValid = false;
                
                // Count is read on each pass, since a position check can replace a position in
                // this collection.
                for (int i = 0; i <= beleg.Positionen.Count - 1; i += 1)
                {
                    var item = beleg.Positionen[i];
                    if (item.Positionstyp == Positionstyp.Artikelposition)
                    {
                        // Positions flagged IsDeleted (non-zero) are skipped, including ones
                        // already replaced by a text position.
                        if (item.Bag.ExistParameter("IsDeleted") && item.Bag.ShortValues["IsDeleted"] != 0)
                        {
                            // The name isValid is inverted: it means "stop/failed". Deleted lines
                            // do not set it, so they do not reject the document.
                            isValid = false;
                            continue;
                        }

                        // The replacement position is not used here, since the conversion has
                        // already changed the document's position list.
                        BelegPosition posNew = null;

                        if (!CheckBelegKontoArtikel(man, item, useLiefermenge, out posNew, errors, istGeplanteAufgabe))
                        {
                            isValid = true;
                            break;
                        }
                    }
                }

                return !isValid;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public static bool CheckBelegKontoArtikel(Mandant man, BelegPosition pos, bool useLiefermenge, out BelegPosition posNew, ApplicationStateInfo errors)
        {
            return CheckBelegKontoArtikel(man, pos, useLiefermenge, out posNew, errors, false);
        }

        /// <summary>
        /// Returns true (allowed) when the document type is not checked, the position is not an
        /// article, or, in quantity mode, its quantity is zero or negative. Otherwise it loads the
        /// active rules for the position, flags the deciding block and leaves the decision to
        /// CheckBelegKontoArtikelSub.
        /// </summary>
        public static bool CheckBelegKontoArtikel(Mandant man, BelegPosition pos, bool useLiefermenge, out BelegPosition posNew, ApplicationStateInfo errors, bool istGeplanteAufgabe)
        {
            try
            {
                posNew = null;

                if (!BasicFunctions.BelegartMitKundenLieferantenArtikelPruefen(man, pos.Parent.Belegart.Kennzeichen, pos.Erfassungsart))
                    return true;

                if (pos.Positionstyp != Positionstyp.Artikelposition)
                    return true;

                if (useLiefermenge && pos.Menge <= 0)
                    return true;

                var list = KontoArtikelData.GetList(man, pos).ToList();
                TraceLog.Logger.Information($"Pos.{pos.Positionsnummer}: {list.Count} aktive Einträge für Konto-Artikel.");

                // In quantity mode, rules with a maximum delivery quantity take precedence: if at
                // least one exists, only those are kept, otherwise all stay.
                if (useLiefermenge && list.Any(k => k.LiefermengeMaximal.GetValueOrDefault() > 0))
                {
                    list = list.Where(p => p.LiefermengeMaximal.GetValueOrDefault() > 0).ToList();
                    TraceLog.Logger.Information($"Pos.{pos.Positionsnummer}: {list.Count} aktive Einträge mit max. Liefermenge für Konto-Artikel.");
                }

                if (!list.Any())
                    return true;

                // Every rule needs its mode before the filters; an unknown code aborts the check
                // with an error.
                ReadKontoArtikelModus(man, list);

                var modesWithoutModusItem = list.Where(p => p.ModusItem == null).ToList();
                if (modesWithoutModusItem.Any())
                {
                    var modii = modesWithoutModusItem.Select(p => p.Modus).Distinct().ToList();
                    var errorDescription = string.Format(Properties.Resources.Modus_X0_fuer_KontoArtikel_nicht_definiert, string.Join(", ", modii));
                    throw new OfficeLineException(25020, errorDescription);
                }

                // Most selective first, so the first entry of each filtered block list is its most
                // selective block.
                list = list.OrderByDescending(p => p.Selektivitaet)
                    .ThenByDescending(p => p.Artikelnummer)
                    .ThenByDescending(p => p.ArtikelgruppeVon)
                    .ThenByDescending(p => p.ArtikelgruppeBis)
                    .ThenByDescending(p => p.Kto)
                    .ThenByDescending(p => p.KtoGruppe)
                    .ThenByDescending(p => p.Land)
                    .ThenByDescending(p => p.Landgruppe)
                    .ToList();

                // isInfo false applies the selectivity filter, so only blocks not outweighed by a
                // more selective release remain.
                IList<KontoArtikelItem> gesperrtExplicit = GetGesperrtExplicit(man, list, false);
                if (gesperrtExplicit.Any())
                {
                    // The flag is set on the object in list, since CheckBelegKontoArtikelSub reads
                    // IstBetroffen from that list.
                    var resultEx = list.FirstOrDefault(p => p.Id == gesperrtExplicit.First().Id);
                    if (resultEx != null)
                        resultEx.IstBetroffen = true;
                }

                IList<KontoArtikelItem> gesperrtAllgemein = GetGesperrtAllgemein(man, list, false);
                if (gesperrtAllgemein.Any())
                {
                    // An explicit block takes precedence: a general block is flagged only when no
                    // explicit one was.
                    if (!list.Any(a => a.IstBetroffen))
                    {
                        var resultAll = list.FirstOrDefault(p => p.Id == gesperrtAllgemein.First().Id);
                        if (resultAll != null)
                            resultAll.IstBetroffen = true;
                    }
                }

                return CheckBelegKontoArtikelSub(man, pos, useLiefermenge, list, out posNew, errors, istGeplanteAufgabe);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Chooses the deciding rule: in quantity mode the first flagged rule with a maximum
        /// quantity, else the first flagged rule, else the first, most selective rule. A releasing
        /// rule may cap the quantity; a blocking rule rejects the position or turns it into a text
        /// position, and the return value is false only when it is rejected.
        /// </summary>
        private static bool CheckBelegKontoArtikelSub(Mandant man, BelegPosition pos, bool useLiefermenge, IList<KontoArtikelItem> kontoArtikelList, out BelegPosition posNew, ApplicationStateInfo errors, bool istGeplanteAufgabe)
        {
            try
            {
                posNew = null;
                KontoArtikelItem confiltered = null;

                if (useLiefermenge)
                    confiltered = kontoArtikelList.FirstOrDefault(a => a.IstBetroffen && a.LiefermengeMaximal.GetValueOrDefault() > 0);

                if (confiltered == null)
                    confiltered = kontoArtikelList.FirstOrDefault(a => a.IstBetroffen);

                if (confiltered == null)
                    confiltered = kontoArtikelList.FirstOrDefault();

                if (confiltered == null)
                    return true;

                // Null means the rule's mode was not resolved, which ends in NotSupportedException
                // below.
                var validOK = confiltered.ModusItem?.ErfassungZulaessig;

                if (validOK != null)
                {
                    if (validOK == true)
                    {
                        // A release limits the quantity only in quantity mode and only when it has
                        // a maximum; otherwise the position passes unchanged.
                        if (useLiefermenge && confiltered.LiefermengeMaximal.GetValueOrDefault() > 0)
                        {
                            if (!BasicFunctions.BelegartMitKundenLieferantenArtikelPruefen(man, pos.Parent.Belegart.Kennzeichen, pos.Erfassungsart))
                                return true;

                            int handle = pos.Handle;
                            // The quantity already ordered within the rule's date range.
                            decimal menge = BelegeData.GetMengeBestellt(man, pos, handle, confiltered.DatumVon, confiltered.DatumBis);
                            // Worked example: maximum 100, already ordered 80, position 30 gives
                            // 110 > 100, so the position is cut to 20; with 120 already ordered
                            // the difference is negative and the position is set to 0.
                            if (menge + pos.MengeBasis > confiltered.LiefermengeMaximal.GetValueOrDefault())
                            {
                                decimal diff = confiltered.LiefermengeMaximal.GetValueOrDefault() - menge;
                                if (diff < 0)
                                    diff = 0;

                                // The warning needs the Meldung flag, but the quantity is cut
                                // either way.
                                if (confiltered.MeldungModus.HasFlag(Konstanten.KontoArtikelMeldungModes.Meldung))
                                {
                                    errors.AppendWarning(25020, string.Format(Properties.Resources.Menge_X0_kann_fuer_Artikel_X1_nicht_geliefert_werden__Pos_wird_angepasst, pos.MengeBasis, pos.Artikelnummer));
                                }

                                // After the base quantity changes, the position, its references
                                // and the whole document are recalculated in this order, then the
                                // trading and packaging quantities are computed from the new
                                // values and copied into DataServiceTransfer.
                                pos.MengeBasis = diff;
                                pos.RefreshMenge();
                                pos.Calculate();
                                pos.UpdateVorgangsReferenzen();

                                pos.Parent.Calculate(false);
                                pos.RefreshStatusmengen();
                                var res = Renlarex.OfficeLine.Shared.ArtikelMengen.Calculate(pos.Mengenart,
                                                                                            pos.Menge,
                                                                                            pos.MengeBasisNks,
                                                                                            pos.UmrechnungsfaktorHandelME,
                                                                                            pos.MengeHandelNks,
                                                                                            pos.VKUmrechnungsfaktorVerpackungsME,
                                                                                            pos.VKMengeVerpackungNks,
                                                                                            0);
                                pos.DataServiceTransfer.MengeHandel = res.MengeHandel;
                                pos.DataServiceTransfer.MengeVerpackung = res.MengeVerpackung;

                                InsertPositionValidationResults(man, pos, confiltered, kontoArtikelList);

                            }
                        }
                    }
                    else
                    {
                        // The message names the partner as supplier or customer by capture type,
                        // followed by the document's account and matchcode.
                        var modus = pos.Erfassungsart == Erfassungsart.Lieferantenbeleg
                                        ? "Lieferant" : "Kunde";

                        string variantentext = string.Empty;
                        if (pos.AuspraegungsHandle > 0)
                            variantentext = man.WawiMethods.GetArtikelVariantenText(pos.AuspraegungsHandle);

                        string description = string.Format(Properties.Resources.Artikel_X0_X1_X2_fuer_X3_X4_X5_nicht_zulaessig,
                                                            pos.Artikelnummer, pos.Bezeichnung1, variantentext, modus, pos.Parent.A0Konto, pos.Parent.A0Matchcode);

                        if (confiltered.MeldungModus.HasFlag(Konstanten.KontoArtikelMeldungModes.EMailVersand))
                        {
                            // No email is created in a scheduled task; without an address the
                            // message is extended instead.
                            if (!istGeplanteAufgabe)
                            {
                                if (String.IsNullOrEmpty(confiltered.MeldungEmailAdresse))
                                    description += Environment.NewLine + Properties.Resources.Email_Adresse_Leer;
                                else
                                    CreateEmail(man, pos, variantentext, confiltered);
                            }
                        }

                        if (confiltered.MeldungModus.HasFlag(Konstanten.KontoArtikelMeldungModes.UmwandelnInTextposition))
                        {
                            // The position is replaced by a text position, only a warning is
                            // raised and true is returned, so the document can still be saved.
                            ChangePosToTextPosition(pos, out posNew);

                            errors.AppendWarning(25020, description);
                            InsertPositionValidationResults(man, pos, confiltered, kontoArtikelList);

                            return true;
                        }
                        else
                        {
                            // Without conversion the position is rejected with an error and the
                            // document check stops at it.
                            errors.AppendError(25020, description);
                            InsertPositionValidationResults(man, pos, confiltered, kontoArtikelList);

                            return false;
                        }
                    }
                }
                else
                    throw new NotSupportedException(string.Format("Der Modus '{0}' ist nicht unterstützt.", confiltered.Modus));
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

            // Reached after the release branch, whether or not the quantity was cut.
            return true;
        }

        /// <summary>
        /// Stores, under the document's capture id, the distinct candidate rule ids joined with ";"
        /// (ids 5, 9, 5 give "5;9") and the id of the deciding rule, after clearing the id text
        /// held on the document.
        /// </summary>
        private static void InsertPositionValidationResults(Mandant man, BelegPosition pos, KontoArtikelItem kontoArtikel, IList<KontoArtikelItem> kontoArtikelList)
        {
            int erfassungsId = BasicFunctions.GetBelegErfassungsId(man, pos.Parent);
            var result = new KontoArtikelValidationResult(man, erfassungsId, pos);
            result.KontoArtikelIdText = String.Join(";", kontoArtikelList.Select(p => p.Id).Distinct());
            result.KontoArtikelIdSelected = kontoArtikel.Id;

            BasicFunctions.SetBelegKontoArtikelIdText(pos.Parent, string.Empty);

            TmpBelegeKontoArtikelData.SetBeendet(man, erfassungsId);
            TmpBelegeKontoArtikelData.Upsert(man, result);
        }

        /// <summary>
        /// Same record as for a position, but keyed by capture id and capture type alone, as used
        /// when a rule is edited.
        /// </summary>
        private static void InsertValidationResults(Mandant man, int erfassungsId, Erfassungsart erfassungsart, KontoArtikelItem kontoArtikel, IList<KontoArtikelItem> kontoArtikelList)
        {
            var result = new KontoArtikelValidationResult(man, erfassungsId, erfassungsart);
            result.KontoArtikelIdText = String.Join(";", kontoArtikelList.Select(p => p.Id).Distinct());
            result.KontoArtikelIdSelected = kontoArtikel.Id;
            TmpBelegeKontoArtikelData.SetBeendet(man, erfassungsId);
            TmpBelegeKontoArtikelData.Upsert(man, result);
        }

        /// <summary>
        /// Builds a text position with a "not deliverable" note and the article number, moves the
        /// client infos from the old position, flags the old one IsDeleted (-1) so the document
        /// loop skips it, and puts the new position where the old one was.
        /// </summary>
        private static void ChangePosToTextPosition(BelegPosition pos, out BelegPosition posNew)
        {
            try
            {
                var beleg = pos.Parent;
                var val = "Nicht lieferbar aufgrund von Validierung: " + pos.Artikelnummer + " " + pos.Bezeichnung1;
                posNew = new BelegPosition(beleg);
                posNew.Initialize(Positionstyp.Textposition);
                posNew.ChangePositionstyp(Positionstyp.Textposition);
                posNew.Langtext = val;
                posNew.Artikelnummer = pos.Artikelnummer;
                BasicFunctions.CopyClientInfos(pos.Bag, posNew.Bag);
                BasicFunctions.ClearClientInfos(pos.Bag);

                pos.Bag.ShortValues["IsDeleted"] = (Int16)(-1);

                // The index is taken before the old position is removed; when HandleNew is not
                // positive or is not found, the new position is appended at the end.
                int key = -1;
                for (int i = 0; i < beleg.Positionen.Count; i++)
                {
                    if (pos.HandleNew > 0 && pos.HandleNew == beleg.Positionen[i].HandleNew)
                    {
                        key = i;
                        break;
                    }
                }

                beleg.Positionen.RemoveAndAddToDeleteCollection(pos.CollectionKey);

                if (key <= -1)
                    beleg.Positionen.AddWithoutNewHandle(posNew);
                else
                    beleg.Positionen.InsertWithoutNewHandle(posNew, key, true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Creates the "article not deliverable" email for a blocking rule: the sender is the
        /// current user's address, which is null when no user is found. Subject and text default to
        /// the resources, and non-empty text blocks for the language replace them after their
        /// placeholders are filled.
        /// </summary>
        private static void CreateEmail(Mandant man, BelegPosition pos, string variantentext, KontoArtikelItem kontoArtikel)
        {
            var sender = man.MainDevice.Entities.USysSecurityUser.GetItem(man.Benutzer.Name)?.EMailValue;
            string betreff = Properties.Resources.Email_Artikel_nicht_lieferbar;

            string template = Properties.Resources.Email_Artikel_X0_X1_X2_nicht_lieferbar__ID_X3;
            var text = string.Format(template, pos.Artikelnummer, pos.Bezeichnung1, variantentext, kontoArtikel.Id);

            string sprache = "D";
            if (String.IsNullOrWhiteSpace(sprache))
                sprache = Renlarex.Core.Tools.ConversionHelper.ToString(man.PropertyManager.PropertiesAllUsers.Sprache);

            var textbausteine = TextbausteineData.GetTextbausteineKontoArtikelEmail(man, sprache);
            if (textbausteine.Any())
            {
                // A missing key yields a default pair whose Value is null, which the null checks
                // below handle.
                var tbSubjekt = textbausteine.FirstOrDefault(p => p.Key.Equals("KtoArtikel - EmailBetreff")).Value;
                var tbText = textbausteine.FirstOrDefault(p => p.Key.Equals("KtoArtikel - EmailText")).Value;

                if (tbSubjekt != null && !String.IsNullOrWhiteSpace(tbSubjekt.Text))
                {
                    betreff = tbSubjekt.Text;
                    betreff = TextbausteinFunctions.ErsetzePlatzhalterKontoArtikelEmail(man, betreff, pos, kontoArtikel);
                }

                if (tbText != null && !String.IsNullOrWhiteSpace(tbText.Text))
                {
                    text = tbText.Text;
                    text = TextbausteinFunctions.ErsetzePlatzhalterKontoArtikelEmail(man, text, pos, kontoArtikel);
                }
            }

            // The mail is stored as a dispatch item through MailVersandData.Upsert rather than
            // sent from here.
            var item = new MailVersandItem(man, kontoArtikel.MeldungEmailAdresse, sender, betreff, text, 42, (short)1, "Kunden-/Lieferanten-Pflege - Validierung");
            MailVersandData.Upsert(man, item);
        }

        /// <summary>
        /// Fills only blank criteria from the account and article: the country from the account's
        /// address delivery country, the account group from the account, and both article group
        /// bounds from the article's group when both are empty. Then it sets Selektivitaet again,
        /// e.g. a rule with only account and article gains country, group and a one-group range.
        /// </summary>
        private static void FillUpDetails(Mandant man, KontoArtikelItem item)
        {
            if ((String.IsNullOrWhiteSpace(item.Land)) && (!String.IsNullOrWhiteSpace(item.Kto)))
            {
                // The tables are read with NOLOCK, so no shared locks are taken; when no row
                // matches, the field stays null.
                var sqlStatement = @"
select a.Lieferland from ELBELORKontokorrent k with (nolock) 
 inner join ELBELORAdressen a with (nolock) on a.Mandant = k.Mandant and a.Adresse = k.Adresse where k.Mandant = @Mandant and k.Kto = @kto";
                item.Land = man.MainDevice.QueryFirstOrDefault<string>(sqlStatement,
                    new
                    {
                        Mandant = man.Id,
                        kto = item.Kto
                    });
            }

            if ((String.IsNullOrWhiteSpace(item.KtoGruppe)) && (!String.IsNullOrWhiteSpace(item.Kto)))
            {
                var sqlStatement = @"
select Gruppe from ELBELORKontokorrent k with (nolock) where Mandant = @Mandant and Kto = @kto";
                item.KtoGruppe = man.MainDevice.QueryFirstOrDefault<string>(sqlStatement,
                    new
                    {
                        Mandant = man.Id,
                        kto = item.Kto
                    });
            }
            if ((!String.IsNullOrWhiteSpace(item.Artikelnummer))
                && (String.IsNullOrWhiteSpace(item.ArtikelgruppeVon) && (String.IsNullOrWhiteSpace(item.ArtikelgruppeBis))))
            {
                // Runs on the Mandant's open connection and transaction, so the lookup takes part
                // in the current transaction.
                var artlItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, item.Artikelnummer, true);
                if (artlItem != null)
                {
                    item.ArtikelgruppeVon = artlItem.Artikelgruppe;
                    item.ArtikelgruppeBis = artlItem.Artikelgruppe;
                }
            }
            item.Selektivitaet = item.CalculateSelektivitaet();
        }

        /// <summary>
        /// Reads the mode list once and assigns the matching mode to every item; the ToList copy
        /// gives ForEach on any IList.
        /// </summary>
        internal static void ReadKontoArtikelModus(Mandant man, IList<KontoArtikelItem> kontoArtikelList)
        {
            var modusItems = KontoArtikelModusData.GetList(man);
            kontoArtikelList.ToList().ForEach(p => ReadKontoArtikelModus(man, p, modusItems));
        }

        /// <summary>
        /// Overwrites ModusItem with the first mode whose code matches, or with null when none
        /// does, which the callers treat as an error.
        /// </summary>
        internal static void ReadKontoArtikelModus(Mandant man, KontoArtikelItem kontoArtikel, IEnumerable<KontoArtikelModusItem> modusItems = null)
        {
            if (modusItems == null)
                modusItems = KontoArtikelModusData.GetList(man);

            kontoArtikel.ModusItem = modusItems.FirstOrDefault(a => a.Modus == kontoArtikel.Modus);
        }
    }
}
