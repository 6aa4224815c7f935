/*
 * Fills the recalculation queue for one client, either by rebuilding it from document data or by
 * adding the entries of a single document. The two restore methods create a schedule entry, check
 * the license, delete the matching queue rows and insert one row for each distinct period,
 * article, variant and charge returned by RessourcenHelper.GetDataBelege. The schedule entry is
 * refreshed in every case and carries the error message when a step throws. AddNewRecalItem
 * filters a document's positions, collapses them by the same key in a dictionary and then replaces
 * the existing queue row for each key.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Wawi.VerpackVerordnung.Helper;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data.Entities.Main;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public class VerpackVerordnungRecalcManager
    {
        public Mandant Mandant { get; }

        public VerpackVerordnungRecalcManager(Mandant mandant)
        {
            Mandant = mandant;
        }

        #region RestoreRecalcItems1
        /// <summary>
        /// Rebuilds the queue by grouping the document data with LINQ, with Mandant included in the
        /// group key, and gives each new row its own current time.
        /// </summary>
        public void RestoreRecalcItems1(int[] periode, string artikelnummer, int auspraegungId, short erfassungsart)
        {
            // Any value other than Verkauf is labelled Einkauf in the schedule text.
            var text = erfassungsart == (int)Erfassungsart.Verkauf ? "Verkauf" : "Einkauf";
            var schedule = VerpackVerordnungHelper.GetVerpackVerordnungAusfuehrungzeitenItem(Mandant, $"Zurücksetzen Historie-Daten für {text}", $"Perioden: {(periode.Any() ? string.Join(", ", periode) : "alle")}; Artikel; {(!string.IsNullOrWhiteSpace(artikelnummer) ? $"{artikelnummer}:{auspraegungId}" : "alle")}");
            try
            {
                // If LicValid throws, nothing has been deleted yet, and the exception still runs
                // through the catch and finally blocks.
                SecurityHelper.LicValid(Mandant, "Verpackungsverordnung", Constants.Lizenzierung.SecurityApps.VerpackVerordnung);

                // The rows matching the filter are cleared here, which is why the inserts below
                // pass deleteBeforeInsert false.
                VerpackVerordnungRecalcData.Delete(Mandant, periode, artikelnummer, auspraegungId, erfassungsart);
                var externeBelegdaten = RessourcenHelper.GetDataBelege(Mandant, periode, artikelnummer, auspraegungId, null, erfassungsart);
                var groupBelegdaten = externeBelegdaten.GroupBy(g => new { g.Mandant, g.Periode, g.Artikelnummer, g.AuspraegungID, g.Charge });
                // Only the group keys are used, and each key becomes one queue row.
                foreach (var belegdaten in groupBelegdaten.Select(g => g.Key))
                {
                    VerpackVerordnungRecalcData.AddRecalcItem(Mandant, new VerpackVerordnungRecalcItemShort 
                    {
                        Mandant = Mandant.Id,
                        Erfassungsart = erfassungsart,
                        Periode = belegdaten.Periode,
                        Artikelnummer = belegdaten.Artikelnummer,
                        AuspraegungID = belegdaten.AuspraegungID,
                        Charge = belegdaten.Charge,
                        ErstelltAm = System.DateTime.Now
                    }, false);
                }
            }
            catch (Exception ex)
            {
                // The message is kept on the schedule entry and the exception is logged and
                // rethrown; the finally block then stores the entry.
                schedule.Memo = ex.Message;
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                VerpackVerordnungHelper.RefreshVerpackVerordnungAusfuehrungzeitenItem(Mandant, schedule);
            }
        }
        #endregion

        #region RestoreRecalcItems
        /// <summary>
        /// belegjahr appears only in the schedule description here; the delete and the data query
        /// are filtered by periode, article and erfassungsart.
        /// </summary>
        public void RestoreRecalcItems(int[] periode, string artikelnummer, int auspraegungId, short erfassungsart, short belegjahr)
        {
            var text = erfassungsart == (int)Erfassungsart.Verkauf ? "Verkauf" : "Einkauf";
            // Used only for the description, where a null or empty array reads as all periods.
            var isPeriodeEmpty = periode == null || periode.Length == 0;
            var schedule = VerpackVerordnungHelper.GetVerpackVerordnungAusfuehrungzeitenItem(Mandant, $"Zurücksetzen Historie-Daten für {text}", $"Belegjahr: {belegjahr}; Perioden: {(isPeriodeEmpty ? "alle" : string.Join(", ", periode))}; Artikel: {(!string.IsNullOrWhiteSpace(artikelnummer) ? $"{artikelnummer}:{auspraegungId}" : "alle")}");
            try
            {
                SecurityHelper.LicValid(Mandant, "Verpackungsverordnung", Constants.Lizenzierung.SecurityApps.VerpackVerordnung);
                VerpackVerordnungRecalcData.Delete(Mandant, periode, artikelnummer, auspraegungId, erfassungsart);
                IEnumerable<VerpackVerordnungRecalcItem> items = RessourcenHelper.GetDataBelege(Mandant, periode, artikelnummer, auspraegungId, null, erfassungsart);
                // The HashSet collapses document lines into distinct period, article, variant and
                // charge tuples. Tuple equality compares the strings by value, so two lines with
                // the same article and charge give one queue row.
                HashSet<(int Periode, string Artikelnummer, int AuspraegungID, string Charge)> distinctItems = new();
                foreach (VerpackVerordnungRecalcItem item in items)
                    distinctItems.Add((item.Periode, item.Artikelnummer, item.AuspraegungID, item.Charge));
                // All rows of this run share one timestamp.
                DateTime jetzt = DateTime.Now;
                foreach ((int periodeItem, string artikelnummerItem, int auspraegungIdItem, string chargeItem) in distinctItems)
                {
                    VerpackVerordnungRecalcData.AddRecalcItem(Mandant, new VerpackVerordnungRecalcItemShort
                    {
                        Mandant = Mandant.Id,
                        Erfassungsart = erfassungsart,
                        Periode = periodeItem,
                        Artikelnummer = artikelnummerItem,
                        AuspraegungID = auspraegungIdItem,
                        Charge = chargeItem,
                        ErstelltAm = jetzt
                    }, false);
                }
            }
            catch ( Exception ex)
            {
                schedule.Memo = ex.Message;
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                VerpackVerordnungHelper.RefreshVerpackVerordnungAusfuehrungzeitenItem(Mandant, schedule);
            }
        }
        #endregion

        #region AddNewRecalItem
        public void AddNewRecalItem(Beleg beleg)
        {
            // Only document types that count in the delivered statistics with a nonzero effect
            // create queue rows.
            if (!(beleg.Belegart.GleichgewichtsStatistikGeliefert && beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung != 0))
                return;

            if (beleg.Erfassungsart == Erfassungsart.Verkauf)
            {
                // Sales documents need the customer account, and a missing account aborts with
                // error 2520. The opt-out field name is matched case-insensitively before it is
                // read, and when the field is set the whole document is skipped.
                var kto = beleg.KontokorrentItem(Mandant) ?? throw new OfficeLineException(2520, $"Kontokorrent {beleg.A0Konto} nicht gefunden.");
                if (kto.UserDefinedFields.Any(g => g.Name.ToLower() == "USER_OhneVerpackungStatistikmengen".ToLower()) &&
                    ConversionHelper.ToBoolean(kto.UserDefinedFields["USER_OhneVerpackungStatistikmengen"].Value))
                    return;
            }

            var items = new Dictionary<string, VerpackVerordnungRecalcItemShort>();
            // Only these position types with a nonzero quantity produce queue entries.
            var posTypes = new List<Positionstyp> { Positionstyp.Artikel, Positionstyp.Endsummenartikel, Positionstyp.TauschgeraetLagerfaehig };
            foreach (var belegPosition in beleg.Positionen.Where(g => posTypes.Contains(g.Positionstyp) && g.Menge != 0))
            {
                if (beleg.Erfassungsart == Erfassungsart.Verkauf)
                {
                    // For sales, the same opt-out is checked for each article, and a set field
                    // skips only that position.
                    var item = belegPosition.ArtikelItem(Mandant) ?? throw new OfficeLineException(2520, $"Artikel {belegPosition.Artikelnummer} nicht gefunden.");
                    if (item.UserDefinedFields.Contains("USER_OhneVerpackungStatistikmengen") &&
                        ConversionHelper.ToBoolean(item.UserDefinedFields["USER_OhneVerpackungStatistikmengen"].Value))
                        continue;
                }

                // For ChargenPflicht 3, one entry is made per charge across all storage places of
                // the position, and a position with no Lagerplatz data or no charges adds nothing.
                // Any other position gets one entry without a charge.
                if (belegPosition.ChargenPflicht == 3)
                {
                    var chargen = belegPosition.Lagerplatz?.Where(g => g.ChargenCollection != null && g.ChargenCollection.Any()).SelectMany(g => g.ChargenCollection);
                    if (chargen != null)
                        foreach (var charge in chargen)
                            AddVerpackVerordnungRecalcItem(belegPosition, charge, items);
                }
                else
                    AddVerpackVerordnungRecalcItem(belegPosition, null, items);
            }

            // deleteBeforeInsert true replaces an existing queue row with the same key, so
            // processing the same document again does not add duplicates.
            foreach (var item in items.Values)
                VerpackVerordnungRecalcData.AddRecalcItem(Mandant, item, true);
        }

        /// <summary>
        /// Adds one entry to the dictionary unless its key is already there. The dictionary is
        /// shared by all positions of the document.
        /// </summary>
        private void AddVerpackVerordnungRecalcItem(BelegPosition belegPosition, ChargenEintrag charge, Dictionary<string, VerpackVerordnungRecalcItemShort> items)
        {
            // The key joins period, article, variant and charge, and uses Dummy when there is no
            // charge. For example, two positions of article A100, variant 0, period 5 without
            // charges both give 5::A100::0::Dummy, so only the first one creates an entry.
            var key = $"{belegPosition.Parent.Periode}::{belegPosition.Artikelnummer}::{belegPosition.AuspraegungsHandle}::{(charge?.Charge ?? "Dummy")}";
            if (items.ContainsKey(key))
                return;

            var item = new VerpackVerordnungRecalcItemShort
            {
                Mandant = Mandant.Id,
                Erfassungsart = (short)belegPosition.Erfassungsart,
                Periode = belegPosition.Parent.Periode,
                Artikelnummer = belegPosition.Artikelnummer,
                AuspraegungID = belegPosition.AuspraegungsHandle,
                Charge = charge?.Charge,
                ErstelltAm = System.DateTime.Now
            };
            items.Add(key, item);
        }
        #endregion
    }
}
