/*
 * Recalculates the delivery dates of open order positions from dated stock buckets per article
 * variant. A public entry first fills Items: with negative availability and default-date articles,
 * with the prepared protocol entries of one Beleg, or with the positions of an in-memory Beleg.
 * InitArticleStructure then attaches article structures, and RefreshBelege releases each open
 * position's quantity into the buckets before giving every position a new date and recording a
 * protocol entry. ExecuteIntern persists the cached Belege, the article status and the protocol.
 * Items, Belege and ItemsProtokoll are shared state that Clear resets at the start of each run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Basic;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Properties;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    public class VerfuegbarkeitLieferterminVerschiebungManager
    {
        /// <summary>
        /// Loaded Belege keyed by BelId, so all positions of one Beleg edit the same instance and
        /// SaveBelege saves each one once.
        /// </summary>
        private Dictionary<int, Beleg> Belege { get; set; } = new Dictionary<int, Beleg>();

        /// <summary>
        /// One entry per article number and AuspraegungID pair; each entry carries its stock
        /// structure and, once prepared, DateDone.
        /// </summary>
        private List<VerfuegbarkeitBestandItem> Items { get; set; } = new List<VerfuegbarkeitBestandItem>();
        /// <summary>
        /// Protocol entries collected by AddProtokoll and written by SaveProtokoll.
        /// </summary>
        private List<VerfuegbarkeitProtokollItem> ItemsProtokoll { get; set; } = new List<VerfuegbarkeitProtokollItem>();

        public Mandant Mandant { get; }

        public VerfuegbarkeitBestandHelper BestandHelper { get; }

        public Message Message { get; }

        public DateTime? DefaultDate { get; }

        public Enums.LieferscheinVerschiebungStatus LieferscheinVerschiebungStatus { get; set; }

        public VerfuegbarkeitLieferterminVerschiebungManager(Mandant mandant, Message message)
        {
            this.Mandant = mandant;
            this.Message = message;
            this.BestandHelper = new VerfuegbarkeitBestandHelper(mandant);
            this.LieferscheinVerschiebungStatus = (Enums.LieferscheinVerschiebungStatus)Renlarex.Core.Tools.ConversionHelper.ToInt16(mandant.PropertyManager.GetValue(250204132)); // Liefertermin Verschiebung: Status
            // A null or invalid DefaultDate turns off both the default-date articles in
            // PrepareIntern and the fallback date in RefreshLiefertermin.
            this.DefaultDate = belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers.BasicFunctions.GetDefaultLiefertermin(this.Mandant);
        }

        public void Execute()
        {
            // Runs the today-quantity manager first; it also clears this manager's state so the
            // run starts empty.
            ExecuteVerfuegbarkeitMengeHeute();
            PrepareIntern();
            ExecuteIntern();
        }

        /// <summary>
        /// Re-applies the protocol entries of one Beleg that were written in Vorbereitet mode, then
        /// deletes those entries.
        /// </summary>
        public void Execute(int belId)
        {
            this.Clear();
            var poItems = VerfuegbarkeitProtokollData.Get(this.Mandant, belId, Enums.LieferscheinVerschiebungStatus.Vorbereitet);
            // Duplicate article and variant pairs collapse into one item, and the first entry's
            // Liefertermin becomes its Lieferdatum.
            foreach (var poItem in poItems)
                if (!this.Items.Any(a => a.Artikelnummer == poItem.Artikelnummer && a.AuspraegungID == poItem.AuspraegungId))
                    this.Items.Add(new VerfuegbarkeitBestandItem() { Mandant = poItem.Mandant, Artikelnummer = poItem.Artikelnummer, AuspraegungID = poItem.AuspraegungId, Lieferdatum = poItem.Liefertermin });

            if (!this.Items.Any())
                return;

            InitArticleStructure();

            PrepareIntern(belId);
            ExecuteIntern();

            // Deletes only the entries read at the start, after the save has run.
            foreach (var poItem in poItems)
                VerfuegbarkeitProtokollData.Delete(this.Mandant, poItem);
        }

        /// <summary>
        /// Recomputes the dates of the given Beleg in memory only: ExecuteIntern is not called, so
        /// nothing is saved and the protocol entries stay in ItemsProtokoll.
        /// </summary>
        public void RefreshBeleg(Beleg beleg)
        {
            ExecuteVerfuegbarkeitMengeHeute();
            PrepareIntern(beleg);
        }

        private void PrepareIntern()
        {
            // Starts with the articles whose availability is negative.
            this.Items.AddRange(VerfuegbarkeitBestandData.GetArtikelVerfuegbarkeitMengeNegativ(this.Mandant, true));

            if (DateTimeHelper.IsValidDate(this.DefaultDate))
            {
                IEnumerable<string> artikelnummerVerfuegbarkeitMengeNegativ = this.Items.Select(a => a.Artikelnummer).Distinct();
                string[] artikelnummerVerfuegbarkeitQuery = VerfuegbarkeitBestandData.Get(this.Mandant).Select(a => a.Artikelnummer).Distinct().ToArray();
                // Adds default-date items only for article numbers not already taken from the
                // negative list, so an article is not added twice by number.
                this.Items.AddRange(VorgangData.GetArtikelVorgangDefaultLiefertermin(this.Mandant, artikelnummerVerfuegbarkeitQuery.Except(artikelnummerVerfuegbarkeitMengeNegativ).ToArray(), this.DefaultDate.Value));
            }

            if (!this.Items.Any())
                return;

            InitArticleStructure();

            // Passes 0 as the Beleg filter for the full run.
            PrepareIntern(0);
        }
        private void PrepareIntern(int belId)
        {
            Message?.DoMeterInit(Resources.InfoProcessingVerfuegbarkeitLiefererminVerschiebungPrepare, this.Items.Count);

            // Items without a Lieferdatum are skipped, never get DateDone and are therefore not
            // marked by SaveArtikel.
            foreach (var item in this.Items.Where(a => a.Lieferdatum.HasValue))
            {
                try
                {
                    // Removes unprocessed protocol entries of this article before new ones are
                    // collected.
                    VerfuegbarkeitProtokollData.DeleteUnverarbeitet(Mandant, item.Artikelnummer, item.AuspraegungID);

                    var abfBelegPositionen = DataAccess.BelegData.GetBelegeBeauftragendOffen(Mandant, item.Artikelnummer, item.AuspraegungID, belId);
                    RefreshBelege(item.ArtikelStructure, abfBelegPositionen.ToList());

                    // Reached only on success; a failing article is logged and the loop goes on
                    // with the next one.
                    item.DateDone = DateTime.Now;
                }
                catch (Exception ex)
                {
                    TraceLog.LogException(ex);
                }
                finally
                {                    
                    // The meter advances on success and on failure.
                    Message?.DoMeterUpdate();
                }
            }

            Message?.DoMeterRemove();
        }

        private void PrepareIntern(Beleg beleg)
        {
            List<AbfBelegPosition> abfBelegPosItems = new List<AbfBelegPosition>();
            // Only article positions count; each one adds an item if its pair is new and always
            // adds a lookup row.
            foreach (var belegPosition in beleg.Positionen.Where(a => a.Positionstyp == Positionstyp.Artikelposition))
            {
                if (!Items.Any(a => a.Artikelnummer == belegPosition.Artikelnummer && a.AuspraegungID == belegPosition.AuspraegungsHandle))
                    Items.Add(new VerfuegbarkeitBestandItem { Mandant = Mandant.Id, Artikelnummer = belegPosition.Artikelnummer, AuspraegungID = belegPosition.AuspraegungsHandle, Lieferdatum = belegPosition.Liefertermin });

                abfBelegPosItems.Add(new AbfBelegPosition { BelId = belegPosition.BelegHandleNew, BelPosId = belegPosition.HandleNew, Artikelnummer = belegPosition.Artikelnummer, AuspraegungID = belegPosition.AuspraegungsHandle, Liefertermin = belegPosition.Liefertermin });
            }

            if (!Items.Any())
                return;

            InitArticleStructure();

            // Registering the passed Beleg under HandleNew makes GetBeleg return this instance
            // instead of loading it again. Add throws on a duplicate key, which the earlier Clear
            // prevents.
            Belege.Add(beleg.HandleNew, beleg);

            foreach (var item in Items)
            {
                // Each item gets only the rows of its own article and variant.
                RefreshBelege(item.ArtikelStructure, abfBelegPosItems.Where(a => a.Artikelnummer == item.Artikelnummer && a.AuspraegungID == item.AuspraegungID).ToList());
            }
        }

        /// <summary>
        /// Two passes per article: first every position's open quantity is pushed back into the
        /// buckets, then each position is placed again. All releases must finish before any
        /// placement, or later positions would see stock still held by earlier ones.
        /// </summary>
        private void RefreshBelege(ArtikelStructure artikelStructure, List<AbfBelegPosition> abfBelegPositionen)
        {
            if (!abfBelegPositionen.Any())
                return;

            // GroupBy is deferred, so the groups are built again for the second loop and for each
            // Count() call.
            var groupBelege = abfBelegPositionen.GroupBy(a => new { a.BelId });
            // One bucket list per article; both passes change these same objects.
            var bestaende = BestandHelper.GetBestand(artikelStructure);
            int count = 0;
            foreach (var belegGroup in groupBelege)
            {
                count = count + 1;
                Beleg beleg = GetBeleg(belegGroup.Key.BelId);
                foreach (var posItem in belegGroup)
                {
                    var belegPosition = beleg.Positionen.FirstOrDefault(a => a.Handle == posItem.BelPosId && a.Artikelnummer == posItem.Artikelnummer && a.AuspraegungsHandle == posItem.AuspraegungID && a.MengeBasis != 0);
                    if (belegPosition == null)
                        continue;

                    // Uses the later of the stored date and the queried date. Example: position on
                    // day 8 and query on day 12 pushes from day 12.
                    var liefertermin = belegPosition.Liefertermin < posItem.Liefertermin ? posItem.Liefertermin : belegPosition.Liefertermin;
                    PushPullBestand(belegPosition, bestaende, liefertermin, pushBestand: true);
                }

                TraceLog.LogVerbose($"{count} von {groupBelege.Count()} geladen (Verfügbarkeit LT-Verschiebung). Aktuelle BelID: {beleg.Handle}");
            }

            foreach (var belegGroup in groupBelege)
            {
                Beleg beleg = GetBeleg(belegGroup.Key.BelId);
                foreach (var posItem in belegGroup)
                {
                    var belegPosition = beleg.Positionen.FirstOrDefault(a => a.Handle == posItem.BelPosId && a.Artikelnummer == posItem.Artikelnummer && a.AuspraegungsHandle == posItem.AuspraegungID && a.MengeBasis != 0);
                    // No null check here; the overload returns early for a missing position.
                    RefreshLiefertermin(belegPosition, bestaende);
                }
            }
        }

        private void InitArticleStructure()
        {
            // The cache lives for one call only and is shared by all items in it.
            ArtikelStructureCache structureCache = new ArtikelStructureCache();

            foreach (var item in this.Items)
            {
                var artikelItem = belnetor.Shared.Data.ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, item.Artikelnummer);
                var ppsRessourcenKopfVariante1 = PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(Mandant, item.Artikelnummer, item.AuspraegungID);

                item.ArtikelStructure = structureCache.GetArtikelStructure(Mandant, artikelItem, item.AuspraegungID, ppsRessourcenKopfVariante1);
            }
        }

        private void ExecuteIntern()
        {
            // The order is Belege, then article status, then protocol.
            this.SaveBelege();
            this.SaveArtikel();
            this.SaveProtokoll();
        }
        private void ExecuteVerfuegbarkeitMengeHeute()
        {
            VerfuegbarkeitMengeHeuteManager manager = new VerfuegbarkeitMengeHeuteManager(Mandant, Message);
            manager.Execute();

            // Resets Items, Belege and ItemsProtokoll so the next preparation starts empty.
            this.Clear();
        }

        private void Clear()
        {
            this.Items = new List<VerfuegbarkeitBestandItem>();
            this.ItemsProtokoll = new List<VerfuegbarkeitProtokollItem>();
            this.Belege = new Dictionary<int, Beleg>();
        }

        private void SaveArtikel()
        {
            foreach (var item in this.Items.Where(a => a.DateDone.HasValue))
            {
                try
                {
                    // Stores DateDone as the article's processing time.
                    VerfuegbarkeitArtikelData.SetArtikelVerfuegbarkeitLieferterminVerschiebungStatus(this.Mandant, item.Artikelnummer, item.AuspraegungID, item.DateDone);
                }
                catch (Exception ex)
                {
                    TraceLog.LogException(ex);
                }
            }
        }

        private void SaveBelege()
        {
            if (!this.Belege.Any()) return;

            // In Vorbereitet mode changed Belege are not saved; only the article status and the
            // protocol entries, which are marked Vorbereitet, are written. Execute(belId) applies
            // those entries later.
            if (LieferscheinVerschiebungStatus == Enums.LieferscheinVerschiebungStatus.Vorbereitet) return;

            try
            {
                Message?.DoMeterInit(Resources.InfoProcessingVerfuegbarkeitLiefererminVerschiebungExecute, this.Belege.Count);
                int count = 0;
                foreach (Beleg beleg in this.Belege.Values)
                {
                    try
                    {
                        count = count + 1;
                        // A Beleg that fails to validate is not saved; the exception is logged and
                        // the loop goes on with the next Beleg.
                        if (!beleg.Validate(true))
                            throw new OfficeLineException(beleg.Errors.GetDescriptionSummary());
                        if (!beleg.Save(true))
                            throw new OfficeLineException(beleg.Errors.GetDescriptionSummary());
                    }
                    catch (Exception ex)
                    {
                        TraceLog.LogException(ex);
                    }
                    finally
                    {
                        TraceLog.LogVerbose($"{count} von {this.Belege.Values.Count} gespeichert (Verfügbarkeit LT-Verschiebung). Aktuelle BelID: {beleg.Handle}");
                        Message?.DoMeterUpdate();
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
            finally
            {
                Message?.DoMeterRemove();
            }
        }

        /// <summary>
        /// Push adds the open quantity back into the buckets, and pull takes it out again after a
        /// position was placed.
        /// </summary>
        private void PushPullBestand(BelegPosition belegPosition, List<VerfuegbarkeitBestandItem> bestaende, DateTime liefertermin, bool pushBestand)
        {
            if (belegPosition == null)
                return;

            VorgangDetailsItem vorPosItem = new VorgangDetailsItem();
            // In RecalcInErfassung mode a pull takes MengeBasis as the ordered quantity without a
            // lookup. A push reads the process details only when a process position handle exists;
            // otherwise the empty item is used.
            if (LieferscheinVerschiebungStatus == Enums.LieferscheinVerschiebungStatus.RecalcInErfassung)
            {
                if (!pushBestand)
                    vorPosItem.Bestellt = belegPosition.MengeBasis;
                else if (belegPosition.VorgangspositionsHandle > 0)
                    vorPosItem = VorgangData.GetVorgangDetails(this.Mandant, belegPosition.VorgangspositionsHandle);
            }
            else
                vorPosItem = VorgangData.GetVorgangDetails(this.Mandant, belegPosition.VorgangspositionsHandle);
            if (vorPosItem.BestelltOffen <= 0) return;

            int factor = pushBestand ? 1 : -1;
            foreach (var bestand in bestaende.Where(a => a.Lieferdatum.HasValue))
            {
                // Push changes only buckets dated on or after liefertermin; pull changes every
                // dated bucket. Example: open 3 and liefertermin day 10, with buckets day 5 = 10,
                // day 10 = 4, day 15 = 20, gives 10, 7, 23.
                if (pushBestand && bestand.Lieferdatum < liefertermin)
                    continue;

                // A null Bestand stays null, because lifted decimal arithmetic with null yields
                // null.
                bestand.Bestand += vorPosItem.BestelltOffen * factor;
            }
        }

        private void RefreshLiefertermin(BelegPosition belegPosition, decimal mengeOffen, DateTime liefertermin)
        {
            if (belegPosition == null)
                return;

            // A date is only moved later, except when the position still holds the default date,
            // which is always replaced. Example: position on day 12 and new day 10 is skipped; the
            // same position on the default date moves to day 10. A null DefaultDate compares
            // against DateTime.MinValue.
            if ((belegPosition.Liefertermin != DefaultDate.GetValueOrDefault().Date) && (belegPosition.Liefertermin >= liefertermin))
                return;

            // Must run before SetLiefertermin, because AddProtokoll reads the current date as
            // LieferterminUrsprung.
            AddProtokoll(belegPosition, mengeOffen, liefertermin);

            // Keeps the previous date in the user field when that field exists.
            if (belegPosition.UserProperties.Contains("USER_LieferterminUrsprung"))
                belegPosition.set_UserProperty("USER_LieferterminUrsprung", belegPosition.Liefertermin);

            belegPosition.SetLiefertermin(liefertermin);
        }

        private void RefreshLiefertermin(BelegPosition belegPosition, List<VerfuegbarkeitBestandItem> bestaende)
        {
            if (belegPosition == null)
                return;

            // The open quantity comes from the same source as in the pull, so placement and pull
            // use the same amount.
            VorgangDetailsItem vorPosItem = LieferscheinVerschiebungStatus != Enums.LieferscheinVerschiebungStatus.RecalcInErfassung
                ? VorgangData.GetVorgangDetails(this.Mandant, belegPosition.VorgangspositionsHandle)
                : new VorgangDetailsItem { Bestellt = belegPosition.MengeBasis };
            if (vorPosItem.BestelltOffen <= 0) return;

            bool refreshed = false;

            // Walks the dated buckets in the order GetBestand returns them and takes the first one
            // that covers the quantity with no later bucket falling below it. Example: quantity 5
            // and buckets day 5 = 6, day 10 = 3, day 15 = 8 give day 15. A null Bestand passes
            // both checks, because lifted comparisons with null are false.
            foreach (var bestand in bestaende.Where(a => a.Lieferdatum.HasValue))
            {
                if (bestand.Bestand < vorPosItem.BestelltOffen)
                    continue;
                if (bestaende.Any(a => a.Lieferdatum > bestand.Lieferdatum && a.Bestand < vorPosItem.BestelltOffen))
                    continue;

                if (!refreshed)
                {
                    RefreshLiefertermin(belegPosition, vorPosItem.BestelltOffen, bestand.Lieferdatum.Value);
                    refreshed = true;
                }

                // After a placement the quantity is taken out of every dated bucket again, so
                // later positions see the reduced stock.
                PushPullBestand(belegPosition, bestaende, belegPosition.Liefertermin, pushBestand: false);

                break;
            }

            // If no bucket qualifies, the position falls back to DefaultDate; with no default date
            // it keeps its date.
            if (!refreshed && DefaultDate.HasValue)
                RefreshLiefertermin(belegPosition, vorPosItem.BestelltOffen, DefaultDate.Value);
        }

        private void AddProtokoll(BelegPosition belegPosition, decimal mengeOffen, DateTime liefertermin)
        {
            // Status records the mode of this run, which overrides the record's default;
            // Execute(belId) later selects entries by this status.
            ItemsProtokoll.Add(new VerfuegbarkeitProtokollItem
            {
                Mandant = Mandant.Id,
                BelId = belegPosition.BelegHandle,
                BelPosId = belegPosition.Handle,
                Artikelnummer = belegPosition.Artikelnummer,
                AuspraegungId = belegPosition.AuspraegungsHandle,
                MengeBasis = mengeOffen,
                Liefertermin = liefertermin,
                LieferterminUrsprung = belegPosition.Liefertermin,
                Datum = DateTime.Now,
                Status = this.LieferscheinVerschiebungStatus
            });
        }

        private void SaveProtokoll()
        {
            if (!this.ItemsProtokoll.Any())
                return;

            foreach (var item in this.ItemsProtokoll)
            {
                VerfuegbarkeitProtokollData.Save(this.Mandant, item);
            }
        }
        private Beleg GetBeleg(int belId)
        {
            // Returns the cached instance, so edits from several positions accumulate on one
            // object.
            if (this.Belege.ContainsKey(belId))
                return this.Belege[belId];

            Beleg beleg = new Beleg(this.Mandant, Erfassungsart.KapaVormerkung);
            // A load failure throws; in PrepareIntern(int) the exception is logged for the article
            // and that article gets no DateDone.
            if (!beleg.Load(belId))
                throw new OfficeLineException(25020, beleg.Errors.GetDescriptionSummary());

            this.Belege.Add(belId, beleg);

            return beleg;
        }
    }
}
