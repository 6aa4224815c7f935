/*
 * Builds packaging-ordinance history records from unprocessed recalculation entries and stores
 * them. The constructor reads two mode settings and loads the unprocessed entries; only if any
 * exist does it also load the substance groups and the Entsorger list. Prepare groups the entries
 * by article, variant and Erfassungsart, then loads the Fa-Belege for each group. For each entry
 * it loads the raw-material and Wareneinsatz items, caching them per article, variant,
 * Erfassungsart and charge. It then builds one history item per entry, with substances, countries,
 * accounts and Entsorger. Execute works only on the HistorieItems that Prepare filled, so it must
 * run afterwards: it deletes existing history rows, validates, saves and writes status back to the
 * recalc entries.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.VerpackVerordnung.Helper;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Engine;
using Message = Renlarex.OfficeLine.Wawi.Basic.Message;


namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// State is shared between Prepare and Execute through Items and HistorieItems; HistorieItems
    /// is only ever appended to in this class and is never cleared.
    /// </summary>
    public class VerpackVerordnungHistorieManager
    {
        /// <summary>
        /// Progress meter target; every use goes through a null-conditional call, so a null Message
        /// simply disables progress output.
        /// </summary>
        public readonly Message Message;

        public Mandant Mandant { get; }
        /// <summary>
        /// Read once in the constructor; GetEinsatzmenge, GetEinsatzmengeTyp, GetWareneinsatzItems
        /// and GetFaBelege branch on it.
        /// </summary>
        public ErmittlungEinsatzmengeMode ErmittlungEinsatzmengeMode { get; }
        /// <summary>
        /// Decides in InitInhaltsstoffe whether substance groups are built from article-level data
        /// or loaded as groups.
        /// </summary>
        public BasisPflegeVerpackInhaltsstoffeMode BasisPflegeVerpackInhaltsstoffeMode { get; }

        /// <summary>
        /// Unprocessed recalc entries, loaded once in the constructor; Prepare resets their status
        /// fields and Execute writes HistorieID and Fehlertext back onto them.
        /// </summary>
        public List<VerpackVerordnungRecalcItem> Items { get; } = new List<VerpackVerordnungRecalcItem>();
        /// <summary>
        /// One entry per recalc item that reached history creation in Prepare, including items
        /// whose processing failed afterwards; Execute filters those out by Fehlertext.
        /// </summary>
        public List<VerpackVerordnungHistorieItem> HistorieItems { get; } = new List<VerpackVerordnungHistorieItem>();

        /// <summary>
        /// Searched by AddInhaltsstoffe for group articles matching a raw material; stays empty if
        /// the constructor returned early or the mode matches neither case.
        /// </summary>
        private List<VerpackVerordnungGruppeItem> VerpackVerordnungGruppen { get; } = new List<VerpackVerordnungGruppeItem>();
        /// <summary>
        /// Entsorger with their account entries, searched by AddEntsorger for each document of a
        /// history item.
        /// </summary>
        private List<EntsorgerItem> Entsorger { get; } = new List<EntsorgerItem>();

        /// <summary>
        /// When no unprocessed entries exist, the constructor returns before loading groups and
        /// Entsorger; this is harmless because Prepare then stops at its empty check.
        /// </summary>
        public VerpackVerordnungHistorieManager(Mandant mandant, Message message)
        {
            this.Mandant = mandant;
            this.Message = message;
            // The cast does not limit the value to defined enum members; an undefined value
            // matches no case in InitInhaltsstoffe and reaches the hybrid branch in
            // GetEinsatzmenge.
            this.ErmittlungEinsatzmengeMode = (ErmittlungEinsatzmengeMode)(ConversionHelper.ToInt16(mandant.PropertyManager.GetValue(250207101)));
            this.BasisPflegeVerpackInhaltsstoffeMode = (BasisPflegeVerpackInhaltsstoffeMode)(ConversionHelper.ToInt16(mandant.PropertyManager.GetValue(250207102)));

            Items.AddRange(VerpackVerordnungRecalcData.GetUnverarbeitet(Mandant));
            // Skips the group and Entsorger loading when there is nothing to process.
            if (!Items.Any()) return;

            InitInhaltsstoffe();
            Entsorger.AddRange(EntsorgerData.Get(Mandant, true));
        }

        /// <summary>
        /// Fills HistorieItems in memory and writes nothing except recalc status for failed entries
        /// and the execution-time entry; errors are caught per entry where possible and otherwise
        /// for the whole run.
        /// </summary>
        public void Prepare()
        {
            // The execution-time entry is created before the empty check, so even an empty run is
            // recorded; the finally block refreshes it in every case.
            var zeitEintrag = VerpackVerordnungHelper.GetVerpackVerordnungAusfuehrungzeitenItem(Mandant, "Historie-Daten vorbereiten", $"Anzahl Einträge: {Items.Count}");

            try
            {
                if (Items == null || Items.Count == 0)
                {
                    VerpackVerordnungHelper.RefreshVerpackVerordnungAusfuehrungzeitenItem(Mandant, zeitEintrag);
                    return;
                }

                // Both the license check and the deletion of processed recalc rows happen before
                // any entry is touched; an exception from either goes to the outer catch and no
                // entry is processed.
                SecurityHelper.LicValid(Mandant, "Verpackungsverordnung", Constants.Lizenzierung.SecurityApps.VerpackVerordnung);
                VerpackVerordnungRecalcData.DeleteVerarbeitet(Mandant);

                // Entries sharing article, variant and Erfassungsart form one aggregate, so
                // Fa-Belege are fetched once per aggregate rather than once per entry; for
                // example, three entries for the same article and variant in periods 1, 1 and 2
                // give one aggregate.
                var aggregates = Items
                    .GroupBy(x => new { x.Artikelnummer, x.AuspraegungID, x.Erfassungsart })
                    .Select(g => new
                    {
                        g.Key.Artikelnummer,
                        g.Key.AuspraegungID,
                        g.Key.Erfassungsart,
                        Items = g.ToList()
                    })
                    .ToList();

                // The meter total is the aggregate count; it advances once per aggregate after all
                // of that aggregate's periods are done.
                Message?.DoMeterInit(Properties.Resources.InfoProcessingPrepareVerpackHistorie, aggregates.Count);

                // caches for Rohstoff and Wareneinsatz items
                var rohstoffCache = new Dictionary<string, List<RohstoffItem>>(); // per Artikel+Auspraegung+Erfassungsart+Charge
                var wareinsatzCache = new Dictionary<string, List<RohstoffItem>>(); // per Artikel+Auspraegung+Erfassungsart+Charge

                // The two caches live across all aggregates; their keys include article, variant
                // and Erfassungsart, so aggregates never share entries.
                foreach (var aggregate in aggregates)
                {
                    // All distinct periods of the aggregate are passed in one call, and the result
                    // is then split by period below.
                    var periods = aggregate.Items
                        .Select(i => i.Periode)
                        .Distinct()
                        .ToArray();

                    // Bestimme Fa-Belege
                    var faBelege = RessourcenHelper.GetDataBelege(Mandant, periods, aggregate.Artikelnummer, aggregate.AuspraegungID, null, aggregate.Erfassungsart).ToList()
                                   ?? new List<VerpackVerordnungRecalcItem>();

                    // Vorindizieren der FaBelege nach Periode -> Charge
                    var faBelegeIndex = new Dictionary<int, Dictionary<string, List<VerpackVerordnungRecalcItem>>>();
                    // Builds a two-level index from period to normalized charge to documents; the
                    // inner dictionary compares charges ignoring case, so "ch1" and "CH1" share
                    // one list.
                    for (var i = 0; i < faBelege.Count; i++)
                    {
                        var f = faBelege[i];
                        if (!faBelegeIndex.TryGetValue(f.Periode, out var chargeMap))
                        {
                            chargeMap = new Dictionary<string, List<VerpackVerordnungRecalcItem>>(StringComparer.OrdinalIgnoreCase);
                            faBelegeIndex[f.Periode] = chargeMap;
                        }

                        // A null charge becomes the empty string, so documents without a charge
                        // are grouped together and matched by entries that also have no charge.
                        var chargeKey = NormalizeCharge(ConversionHelper.ToString(f.Charge));
                        if (!chargeMap.TryGetValue(chargeKey, out var lst))
                        {
                            lst = new List<VerpackVerordnungRecalcItem>();
                            chargeMap[chargeKey] = lst;
                        }

                        lst.Add(f);
                    }

                    // Items nach Periode gruppieren
                    var byPeriode = aggregate.Items
                        .GroupBy(i => i.Periode)
                        .ToDictionary(g => g.Key, g => g.ToList());

                    // A period with no matching documents leaves faBelegeByChargeKey null, so
                    // belegeCharge stays null for all its entries.
                    foreach (var periodeGroup in byPeriode)
                    {
                        // use precomputed faBelegeIndex for this period if available
                        Dictionary<string, List<VerpackVerordnungRecalcItem>> faBelegeByChargeKey = null;
                        // Even with no documents, the entry still gets a history item, but
                        // AddKontokorrente adds no accounts and Validate later rejects it with the
                        // missing-accounts warning.
                        faBelegeIndex.TryGetValue(periodeGroup.Key, out faBelegeByChargeKey);

                        foreach (var recalcItem in periodeGroup.Value)
                        {
                            // Uses the same normalization as the index so the charge lookup below
                            // can succeed.
                            var chargeKey = NormalizeCharge(ConversionHelper.ToString(recalcItem.Charge));

                            // reset state
                            recalcItem.VerarbeitetStatus = 0;
                            // Clears error and warning from an earlier run; Execute decides
                            // validity solely by Fehlertext, so a stale text would wrongly exclude
                            // the entry.
                            recalcItem.Fehlertext = null;
                            recalcItem.Warnung = null;

                            // Rohstoff items aus Cache oder laden (per artikel+charge)
                            var rohstoffCacheKey = MakeKey(aggregate.Artikelnummer, aggregate.AuspraegungID, aggregate.Erfassungsart, chargeKey);
                            // Loaded outside the per-entry try, so an exception here is not stored
                            // on the entry but ends the whole Prepare through the outer catch.
                            if (!rohstoffCache.TryGetValue(rohstoffCacheKey, out var rohstoffItems))
                            {
                                // GetRohstoffItems always returns at least the article's own self
                                // entry, so this list is never empty.
                                rohstoffItems = GetRohstoffItems(aggregate.Artikelnummer, aggregate.AuspraegungID, chargeKey, aggregate.Erfassungsart) ?? new List<RohstoffItem>();
                                rohstoffCache[rohstoffCacheKey] = rohstoffItems;
                            }

                            try
                            {
                                // resolve belegeCharge by charge (case-insensitive)
                                List<VerpackVerordnungRecalcItem> belegeCharge = null;
                                // Returns null when the period has no documents or none carry this
                                // charge; AddInhaltsstoffe and AddKontokorrente both handle null.
                                faBelegeByChargeKey?.TryGetValue(chargeKey, out belegeCharge);

                                // Wareneinsatz items aus Cache oder laden (per artikel+charge)
                                var wareInsatzCacheKey = MakeKey(aggregate.Artikelnummer, aggregate.AuspraegungID,
                                    aggregate.Erfassungsart, chargeKey);
                                // The key omits the period, so the same charge in another period
                                // of this aggregate reuses the cached list.
                                if (!wareinsatzCache.TryGetValue(wareInsatzCacheKey, out var wareinsatzItems))
                                {
                                    // Returns an empty list in FaBelegePositionenMenge mode, for
                                    // Erfassungsart 4100 or for a blank charge.
                                    wareinsatzItems = GetWareneinsatzItems(recalcItem.Artikelnummer, recalcItem.AuspraegungID,
                                        recalcItem.Charge, recalcItem.Erfassungsart) ?? new List<RohstoffItem>();
                                    wareinsatzCache[wareInsatzCacheKey] = wareinsatzItems;
                                }

                                // From here on the history item is in HistorieItems; if a later
                                // step throws, it stays there with Fehlertext set on its recalc
                                // item and Execute skips it.
                                var historieItem = GetNewVerpackVerordnungHistorieItem(recalcItem);

                                // indexierte Wareneinsatz-Items for quick matching
                                var wareinsatzByRes = wareinsatzItems
                                    .GroupBy(w => new { w.Ressourcenummer, w.AuspraegungID })
                                    .ToDictionary(g => g.Key, g => g.ToList());

                                // AddInhaltsstoffe for Ressourcen mit Wareneinsatz (averaged per resource/auspraegung)
                                foreach (var ressource in rohstoffItems)
                                {
                                    // Anonymous types with the same property names and types
                                    // compare by value, so this key matches the GroupBy keys of
                                    // wareinsatzByRes.
                                    var resKey = new { Ressourcenummer = ressource.Ressourcenummer, ressource.AuspraegungID };
                                    if (wareinsatzByRes.TryGetValue(resKey, out var wareinsatzForRes))
                                    {
                                        // Averages all Wareneinsatz quantities for this resource
                                        // and variant; for example, quantities 2 and 4 give an
                                        // average of 3.
                                        decimal sum = 0m;
                                        var count = 0;
                                        for (var wi = 0; wi < wareinsatzForRes.Count; wi++)
                                        {
                                            var w = wareinsatzForRes[wi];
                                            sum += w.EinsatzMenge;
                                            // Marks the entry as covered by a raw material so the
                                            // next loop does not add it again; the cached list is
                                            // shared between entries, so the flags are reset after
                                            // AddKontokorrente.
                                            w.Checked = true;
                                            count++;
                                        }
                                        // A GroupBy group is never empty, so count is always
                                        // positive here; the guard only protects the division.
                                        var avg = count > 0 ? sum / count : 0m;
                                        AddInhaltsstoffe(historieItem, ressource, recalcItem, avg, belegeCharge);
                                    }
                                    else
                                    {
                                        // Without Wareneinsatz the quantity is 0: hybrid mode then
                                        // falls back to the resource quantity, while
                                        // WareinsatzMenge mode yields 0 and the substance is
                                        // skipped.
                                        AddInhaltsstoffe(historieItem, ressource, recalcItem, 0m, belegeCharge);
                                    }
                                }

                                // AddInhaltsstoffe for Wareneinsatz-only entries
                                for (var wi = 0; wi < wareinsatzItems.Count; wi++)
                                {
                                    var ws = wareinsatzItems[wi];
                                    // Wareneinsatz entries with no matching raw material
                                    // contribute with their own EinsatzMenge as both the resource
                                    // and the Wareneinsatz quantity.
                                    if (!ws.Checked) AddInhaltsstoffe(historieItem, ws, recalcItem, ws.EinsatzMenge, belegeCharge);
                                }

                                // Runs after the substances, so MengeBasis and the accounts are
                                // set from the same charge documents used for the delivery-date
                                // fallback.
                                AddKontokorrente(historieItem, belegeCharge);

                                // cleanup checked flags
                                for (var wi = 0; wi < wareinsatzItems.Count; wi++) wareinsatzItems[wi].Checked = false;
                            }
                            catch (Exception ex)
                            {
                                // The failure stays local to this entry; processing continues with
                                // the next one.
                                recalcItem.Fehlertext = ex.Message;
                                TraceLog.LogException(ex);
                            }
                            finally
                            {
                                // Only failed entries are written back immediately; successful
                                // ones are refreshed at the end of Execute.
                                if (!string.IsNullOrWhiteSpace(recalcItem.Fehlertext)) VerpackVerordnungRecalcData.RefreshRecalcStatus(Mandant, recalcItem);
                            }
                        }
                    }

                    // One meter step per aggregate, matching the total set in DoMeterInit.
                    Message?.DoMeterUpdate();
                }
            }
            catch (Exception ex)
            {
                // A run-level failure is recorded on the execution-time entry; any history items
                // built up to that point stay in HistorieItems.
                zeitEintrag.Memo = ex.Message;
                TraceLog.LogException(ex);
            }
            finally
            {
                VerpackVerordnungHelper.RefreshVerpackVerordnungAusfuehrungzeitenItem(Mandant, zeitEintrag);
                Message?.DoMeterRemove();
            }
        }

        /// <summary>
        /// Persists what Prepare built; with no prior Prepare, HistorieItems is empty and the
        /// method only records the execution-time entry.
        /// </summary>
        public void Execute()
        {
            // The meter total counts all histories, but only valid ones advance it, so the meter
            // can stop short of the total.
            Message?.DoMeterInit(Properties.Resources.InfoProcessingExecuteVerpackHistorie, HistorieItems.Count);
            var zeitEintrag = VerpackVerordnungHelper.GetVerpackVerordnungAusfuehrungzeitenItem(Mandant, "Historie-Daten speichern", $"Anzahl Historie-Einträge: {HistorieItems.Count}");

            var count = HistorieItems.Count;

            var itemsCount = count;
            try
            {
                // capture the recalc items for which we prepared histories before deleting
                var recalcItems = HistorieItems.Select(g => g.VerpackVerordnungRecalcItem).ToList();

                // only consider histories whose recalc item has no Fehlertext
                var validHistories = HistorieItems.Where(h => string.IsNullOrWhiteSpace(h.VerpackVerordnungRecalcItem?.Fehlertext)).ToList();

                // Deletes every existing row for the valid keys before saving any; a history that
                // then fails Validate leaves its key with no stored history.
                foreach (var item in validHistories) VerpackVerordnungHistorieData.Delete(Mandant, item.Periode, item.Artikelnummer, item.AuspraegungID, item.Charge, item.Erfassungsart);

                var i = 0;
                foreach (var item in validHistories)
                {
                    try
                    {
                        // Validate writes the reason into Warnung; the entry is skipped but still
                        // counts for progress in the finally block.
                        if (!Validate(item)) continue;
                        VerpackVerordnungHistorieData.Save(Mandant, item);
                        // Copies item.ID onto the recalc item so the status refresh at the end
                        // stores the link to the saved history.
                        item.VerpackVerordnungRecalcItem.HistorieID = item.ID;
                    }
                    catch (Exception ex)
                    {
                        // A save failure marks only this entry; the remaining histories are still
                        // saved and the captured recalc items are still refreshed.
                        item.VerpackVerordnungRecalcItem.Fehlertext = ex.Message;
                        TraceLog.LogException(ex);
                    }
                    finally
                    {
                        // Prints progress every 100 histories, for example at 100/250 and 200/250.
                        if (++i % 100 == 0) Debug.Print($"Progress: {i}/{validHistories.Count}");
                        Message?.DoMeterUpdate();
                        itemsCount--;
                    }
                }

                // refresh all captured recalc items
                recalcItems.ForEach(g => VerpackVerordnungRecalcData.RefreshRecalcStatus(Mandant, g));
            }
            catch (Exception ex)
            {
                // A run-level failure is stored in Fehlertext here, whereas Prepare stores it in
                // Memo.
                zeitEintrag.Fehlertext = ex.Message;
                TraceLog.LogException(ex);
            }
            finally
            {
                VerpackVerordnungHelper.RefreshVerpackVerordnungAusfuehrungzeitenItem(Mandant, zeitEintrag);
                Message?.DoMeterRemove();
                Debug.Print($"Fertig. Items: {count}");
            }
        }

        /// <summary>
        /// Any mode other than the two cases leaves the groups empty, so no substances are found
        /// and every history fails Validate with the no-substances warning.
        /// </summary>
        private void InitInhaltsstoffe()
        {
            switch (BasisPflegeVerpackInhaltsstoffeMode)
            {
                case BasisPflegeVerpackInhaltsstoffeMode.Artikelebene:
                    var artikelInhaltsstoffe = InhaltsstoffArtikelData.Get(Mandant);
                    // Article-level substance data is turned into groups by the helper only when
                    // rows exist, so both modes yield the same group shape for AddInhaltsstoffe.
                    if (artikelInhaltsstoffe.Any())
                        VerpackVerordnungGruppen.AddRange(VerpackVerordnungHelper.InhaltsstoffeToVerpackungsgruppe(Mandant, artikelInhaltsstoffe));
                    break;
                case BasisPflegeVerpackInhaltsstoffeMode.Verpackungsgruppenebene:
                    VerpackVerordnungGruppen.AddRange(VerpackVerordnungGruppeData.Get(Mandant, true));
                    break;
            }
        }

        /// <summary>
        /// Copies the key fields from the recalc item and keeps a back reference, which Execute
        /// uses to filter by Fehlertext and to write back HistorieID and warnings.
        /// </summary>
        private VerpackVerordnungHistorieItem GetNewVerpackVerordnungHistorieItem(VerpackVerordnungRecalcItem item)
        {
            var historie = new VerpackVerordnungHistorieItem
            {
                Mandant = Mandant.Id,
                Erfassungsart = item.Erfassungsart,
                Periode = item.Periode,
                Artikelnummer = item.Artikelnummer,
                AuspraegungID = item.AuspraegungID,
                Charge = item.Charge,
                VerpackVerordnungRecalcItem = item,
            };

            HistorieItems.Add(historie);

            return historie;
        }

        /// <summary>
        /// For Erfassungsart other than 4100, takes the resources from the charge's production
        /// documents and falls back to the article's master resources when there are none. It
        /// always appends the article itself with EinsatzMenge 1 and Vererbung true, so for 4100
        /// the list holds only that self entry.
        /// </summary>
        private List<RohstoffItem> GetRohstoffItems(string artikelnummer, int auspraegungId, string charge, short erfassungsart)
        {
            var ret = new List<RohstoffItem>();
            if (erfassungsart != 4100)
            {
                var res = RessourcenHelper.GetPpsFaBelegeRessourcenItems(Mandant, artikelnummer, auspraegungId, charge).ToList();

                // The fallback applies when the charge-specific lookup returns nothing, including
                // for a blank charge if the helper returns nothing then.
                if (!res.Any()) res = RessourcenHelper.GetRessourcenItems(Mandant, artikelnummer, auspraegungId).ToList();

                ret.AddRange(res);
            }

            // The self entry lets substances maintained directly on the article count, and its
            // Vererbung true lets it pass the Vererbung checks in AddInhaltsstoffe.
            ret.Add(new RohstoffItem
            {
                Mandant = Mandant.Id,
                Ressourcenummer = artikelnummer,
                AuspraegungID = auspraegungId,
                EinsatzMenge = 1,
                Vererbung = true
            });

            return ret;
        }

        /// <summary>
        /// Returns an empty list for Erfassungsart 4100 or a blank charge; otherwise, in the hybrid
        /// mode it first tries Wareneinsatz-based documents, and in every mode it falls back to the
        /// plain document lookup when the list is still empty.
        /// </summary>
        private List<int> GetFaBelege(string artikelnummer, int auspraegungId, string charge, short erfassungsart)
        {
            if (erfassungsart == 4100)
                return new List<int>();

            if (string.IsNullOrWhiteSpace(charge))
                return new List<int>();

            var ret = new List<int>();

            // In the other modes ret stays empty here, so the plain lookup below always runs for
            // them.
            if (ErmittlungEinsatzmengeMode == ErmittlungEinsatzmengeMode.FaBelegePositionenMengeOderWareinsatzMenge)
                ret.AddRange(RessourcenHelper.GetWareneinsatzFaBelege(Mandant, artikelnummer, auspraegungId, charge).ToList());

            if (!ret.Any())
                return RessourcenHelper.GetFaBelege(Mandant, artikelnummer, auspraegungId, charge).ToList();

            return ret;
        }

        /// <summary>
        /// The three early returns mirror the cases in which no Wareneinsatz quantity can exist for
        /// an entry.
        /// </summary>
        private List<RohstoffItem> GetWareneinsatzItems(string artikelnummer, int auspraegungId, string charge, short erfassungsart)
        {
            if (ErmittlungEinsatzmengeMode == ErmittlungEinsatzmengeMode.FaBelegePositionenMenge) return new List<RohstoffItem>();

            if (erfassungsart == 4100) return new List<RohstoffItem>();
            if (string.IsNullOrWhiteSpace(charge)) return new List<RohstoffItem>();
            return RessourcenHelper.GetWareneinsatzItems(Mandant, artikelnummer, auspraegungId, charge).ToList();
        }

        /// <summary>
        /// Checks in order and stops at the first failure, so an entry carries at most one of the
        /// three warnings.
        /// </summary>
        private static bool Validate(VerpackVerordnungHistorieItem item)
        {
            if (!item.Inhaltsstoffe.Any())
            {
                item.VerpackVerordnungRecalcItem.Warnung = $"Keine gültigen Inhaltstoffe gefunden.";
                return false;
            }

            if (!item.Kontokorrente.Any())
            {
                item.VerpackVerordnungRecalcItem.Warnung = $"Keine Kontokorrenten vorhanden.";
                return false;
            }

            // MengeBasis is the sum over the accounts; it can be zero when the document quantities
            // cancel out or are all zero.
            if (item.MengeBasis == decimal.Zero)
            {
                item.VerpackVerordnungRecalcItem.Warnung = $"Menge ist 0.";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Adds one substance record per valid substance of every matching group article, with
        /// countries resolved by delivery date. The quantity recorded depends on
        /// ErmittlungEinsatzmengeMode through GetEinsatzmenge.
        /// </summary>
        private void AddInhaltsstoffe(VerpackVerordnungHistorieItem historieItem, RohstoffItem rohstoff, VerpackVerordnungRecalcItem recalcItem, decimal einsatzMengeWareneinsatz, IEnumerable<VerpackVerordnungRecalcItem> belegeCharge)
        {
            // Group articles must match the raw material on number, variant and Vererbung; with
            // the check at 410, only raw materials whose Vererbung is true ever yield substances.
            var gruppenArtikelItems = VerpackVerordnungGruppen.SelectMany(g => g.Artikel).Where(g => g.Artikelnummer == rohstoff.Ressourcenummer && g.AuspraegungID == rohstoff.AuspraegungID && g.Vererbung == rohstoff.Vererbung);

            // Fills a missing delivery date with the earliest document delivery date; it changes
            // the recalc item itself, so the date is also used later by AddEntsorger and the
            // country checks.
            if (!recalcItem.Liefertermin.IsValidDate() && belegeCharge != null && belegeCharge.Any())
                recalcItem.Liefertermin = belegeCharge.Min(g => g.Liefertermin.Date);

            foreach (var gruppenArtikelItem in gruppenArtikelItems)
            {
                // Group-article and substance validity are checked against the charge creation
                // date, while country and Entsorger validity use the delivery date.
                if (gruppenArtikelItem.GueltigVon.HasValue && gruppenArtikelItem.GueltigVon.GetValueOrDefault().Date > recalcItem.ChargeErstellungsdatum.Date)
                    continue;

                if (gruppenArtikelItem.GueltigBis.HasValue && gruppenArtikelItem.GueltigBis.GetValueOrDefault().Date < recalcItem.ChargeErstellungsdatum.Date)
                    continue;

                // Skipping here only passes over the current group article; the remaining group
                // articles for this raw material are still checked.
                if (!gruppenArtikelItem.Parent.Inhaltsstoffe.Any())
                    continue;

                foreach (var inhaltsstoffItem in gruppenArtikelItem.Parent.Inhaltsstoffe)
                {
                    // Because && binds tighter than ||, the substance is skipped when the group
                    // article has Vererbung false, or when the charge date lies before GueltigVon,
                    // or when it lies after GueltigBis.
                    if (!gruppenArtikelItem.Vererbung || inhaltsstoffItem.GueltigVon.HasValue && inhaltsstoffItem.GueltigVon.GetValueOrDefault().Date > recalcItem.ChargeErstellungsdatum.Date || inhaltsstoffItem.GueltigBis.HasValue && inhaltsstoffItem.GueltigBis.GetValueOrDefault().Date < recalcItem.ChargeErstellungsdatum.Date)
                        continue;

                    var histInhaltsstoffItem = new VerpackVerordnungHistorieInhaltsstoffeItem
                    {
                        Mandant = Mandant.Id,
                        HerkunftArtikelnummer = rohstoff.Ressourcenummer,
                        HerkunftAuspraegungID = rohstoff.AuspraegungID,
                        RessourceMenge = rohstoff.EinsatzMenge,
                        Inhaltsstoff = inhaltsstoffItem.Inhaltsstoff,
                        MengeInGramm = inhaltsstoffItem.MengeInGramm,
                        WareneinsatzMenge = einsatzMengeWareneinsatz,
                        HerkunftEinsatzmenge = GetEinsatzmenge(rohstoff.EinsatzMenge, einsatzMengeWareneinsatz),
                        HerkunftEinsatzmengeTyp = GetEinsatzmengeTyp(rohstoff.EinsatzMenge, einsatzMengeWareneinsatz),
                    };

                    // No record is added when the effective quantity is 0, for example in
                    // WareinsatzMenge mode for a resource without Wareneinsatz.
                    if (histInhaltsstoffItem.HerkunftEinsatzmenge == decimal.Zero) continue;

                    // Each country valid on the delivery date is copied with its own
                    // StatistikMode.
                    foreach (var inhaltsstoffLandItem in inhaltsstoffItem.InhaltsstoffItem.Laender)
                    {
                        if (inhaltsstoffLandItem.GueltigVon.HasValue && inhaltsstoffLandItem.GueltigVon.GetValueOrDefault().Date > recalcItem.Liefertermin.Date || inhaltsstoffLandItem.GueltigBis.HasValue && inhaltsstoffLandItem.GueltigBis.GetValueOrDefault().Date < recalcItem.Liefertermin.Date)
                            continue;

                        var histInhaltsstoffLandItem = new VerpackVerordnungHistorieInhaltsstoffeLandItem
                        {
                            Mandant = Mandant.Id,
                            Land = inhaltsstoffLandItem.Land,
                            StatistikMode = inhaltsstoffLandItem.StatistikMode
                        };

                        histInhaltsstoffItem.Laender.Add(histInhaltsstoffLandItem);
                    }

                    // When any country needs statistics and documents exist, each distinct A1Land
                    // of the documents not already listed is added in upper case without
                    // statistics. For example, with DE present and documents for de and AT, only
                    // AT is added.
                    if (histInhaltsstoffItem.Laender.Any(g => g.StatistikMode == StatistikMode.MitStatistik) && belegeCharge != null)
                    {
                        foreach (var beleg in belegeCharge.Select(g => g.A1Land).Distinct().Where(@_ => !histInhaltsstoffItem.Laender.Any(l => l.Land.ToLower() == @_.ToLower())))
                        {
                            var histInhaltsstoffLandItem = new VerpackVerordnungHistorieInhaltsstoffeLandItem
                            {
                                Mandant = Mandant.Id,
                                Land = beleg.ToUpper(),
                                StatistikMode = StatistikMode.OhneStatistik
                            };

                            histInhaltsstoffItem.Laender.Add(histInhaltsstoffLandItem);
                        }
                    }

                    historieItem.Inhaltsstoffe.Add(histInhaltsstoffItem);
                }
            }
        }

        /// <summary>
        /// A null document list adds no accounts and leaves MengeBasis untouched, which Validate
        /// then rejects.
        /// </summary>
        private void AddKontokorrente(VerpackVerordnungHistorieItem historieItem, IEnumerable<VerpackVerordnungRecalcItem> belege)
        {
            if (belege == null) return;

            // One account row per combination of Kto, A0Land and A1Land; for example, two
            // documents for the same account and countries with Menge 10 and 5 give one row with
            // MengeBasis 15.
            var gruppierteKts = belege.GroupBy(g => new { g.Kto, g.A0Land, g.A1Land });

            foreach (var key in gruppierteKts)
            {
                var histKtoItem = new VerpackVerordnungHistorieKtoItem
                {
                    Mandant = Mandant.Id,
                    Kto = key.Key.Kto,
                    A0Land = key.Key.A0Land,
                    A1Land = key.Key.A1Land,
                    MengeBasis = key.Sum(g => g.Menge),
                    GesamtpreisInternEW = key.Sum(g => g.GesamtpreisInternEW),
                };

                historieItem.Kontokorrente.Add(histKtoItem);

                foreach (var recalcItem in key) AddEntsorger(historieItem, recalcItem, key.Key.Kto);
            }

            // The history totals are the sums over all account rows, so they equal the sums over
            // all documents of the charge.
            historieItem.MengeBasis = historieItem.Kontokorrente.Sum(g => g.MengeBasis);
            historieItem.GesamtpreisInternEW = historieItem.Kontokorrente.Sum(g => g.GesamtpreisInternEW);
        }

        /// <summary>
        /// Books the document's quantity and price onto the first Entsorger entry that matches the
        /// account, article and variant and is valid on the delivery date.
        /// </summary>
        private void AddEntsorger(VerpackVerordnungHistorieItem historieItem, VerpackVerordnungRecalcItem item, string kto)
        {
            // The account comparison ignores case, and a blank article pattern is replaced by the
            // item's own article, so it matches any article. Sorting by Artikelnummer descending
            // puts entries with an empty or null pattern last, so entries naming an article are
            // tried first.
            var entsorgerKtoItems = Entsorger.SelectMany(g => g.Kontokorrente).
                Where(k => k.Kto.ToLower() == kto.ToLower() && new Wildcard(!string.IsNullOrWhiteSpace(k.Artikelnummer) ? k.Artikelnummer : item.Artikelnummer).IsMatch(item.Artikelnummer) && new Wildcard(k.AuspraegungID.ToString()).IsMatch(item.AuspraegungID.ToString())).
                OrderByDescending(g => g.Artikelnummer);

            foreach (var entsorgerKtoItem in entsorgerKtoItems)
            {
                if (entsorgerKtoItem.GueltigVon.HasValue && entsorgerKtoItem.GueltigVon.GetValueOrDefault().Date > item.Liefertermin.Date ||
                    entsorgerKtoItem.GueltigBis.HasValue && entsorgerKtoItem.GueltigBis.GetValueOrDefault().Date < item.Liefertermin.Date)
                    continue;

                // Entries for the same Entsorger and delivery date are merged, so several
                // documents add up in one record.
                var ent = historieItem.Entsorger.FirstOrDefault(g => g.Entsorger == entsorgerKtoItem.Entsorger && g.Lieferdatum.Date == item.Liefertermin.Date);
                if (ent == null)
                {
                    ent = new VerpackVerordnungHistorieEntsorgerItem
                    {
                        Mandant = Mandant.Id,
                        Entsorger = entsorgerKtoItem.Entsorger,
                        Lieferdatum = item.Liefertermin.Date,
                    };

                    historieItem.Entsorger.Add(ent);
                }

                ent.MengeBasis += item.Menge;
                ent.GesamtpreisInternEW += item.GesamtpreisInternEW;

                // Stops after the first valid match so each document is counted for exactly one
                // Entsorger.
                break;
            }
        }

        // helper functions
        private static string MakeKey(string artikel, int auspraegungId, int erfassungsart, string chargeKey)
        {
            // Null parts become empty; for example, article A, variant 3, Erfassungsart 2 and an
            // empty charge give "A|3|2|".
            return (artikel ?? string.Empty) + "|" + auspraegungId + "|" + erfassungsart + "|" + (chargeKey ?? string.Empty);
        }

        private static string NormalizeCharge(string s)
        {
            // Only maps null to the empty string and does not trim or change case;
            // case-insensitive matching comes from the dictionary comparer used in the index.
            return (s ?? string.Empty);
        }

        /// <summary>
        /// Hybrid example: a resource quantity of 5 with a Wareneinsatz of 3 gives 3, while a
        /// Wareneinsatz of 0 or 7 gives 5.
        /// </summary>
        private decimal GetEinsatzmenge(decimal ressMenge, decimal wareneinsatzMenge)
        {
            if (ErmittlungEinsatzmengeMode == ErmittlungEinsatzmengeMode.FaBelegePositionenMenge) return ressMenge; //Fa-Belege-Basis
            if (ErmittlungEinsatzmengeMode == ErmittlungEinsatzmengeMode.WareinsatzMenge) return wareneinsatzMenge; //Wareneinsatz-Basis
            // A zero Wareneinsatz counts as missing, so the resource quantity is used instead of
            // 0.
            return wareneinsatzMenge != decimal.Zero && wareneinsatzMenge < ressMenge ? wareneinsatzMenge : ressMenge; //Hybrid-Basis
        }

        /// <summary>
        /// Makes the same decision as GetEinsatzmenge and reports which source was used, so the
        /// recorded quantity and its type always agree.
        /// </summary>
        private EinsatzMengeMode GetEinsatzmengeTyp(decimal ressMenge, decimal wareneinsatzMenge)
        {
            if (ErmittlungEinsatzmengeMode == ErmittlungEinsatzmengeMode.FaBelegePositionenMenge) return EinsatzMengeMode.FaBelegePositionenMenge; //Fa-Belege-Basis
            if (ErmittlungEinsatzmengeMode == ErmittlungEinsatzmengeMode.WareinsatzMenge) return EinsatzMengeMode.WareinsatzMenge; //Wareneinsatz-Basis
            return wareneinsatzMenge != decimal.Zero && wareneinsatzMenge < ressMenge ? EinsatzMengeMode.WareinsatzMenge : EinsatzMengeMode.FaBelegePositionenMenge; //Hybrid-Basis
        }
    }
}
