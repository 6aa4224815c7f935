/*
 * Keeps the stock of each article, variant and location in memory for a disposition run and hands
 * it out to demand items in list order. Init loads stock and receipts, keeps cloned copies as a
 * baseline and prepares the working copy, and ResetBestand restores the working copy from that
 * baseline. DistributeBestand pulls stock for each item, first adding receipts dated up to the
 * item's horizon as new batches, and may switch resources for the items that follow. SaveVerfall
 * uses MHDVerfallData to write batches whose expiry date falls before the stock date.
 */
using belnetor.Shared.Data;
using Dapper;
using NLog;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
namespace belnetor.Disposition
{
    public class DisBestandManager
    {
        #region Properties

        /// <summary>
        /// Working stock keyed by ArtikelStandortKey. InitBestand, pulls, PushBestand and
        /// SetTopLevelBestand all change it.
        /// </summary>
        public Dictionary<string, DisBestandItem> Bestaende { get; private set; }

        /// <summary>
        /// Cloned copies of the loaded stock, used by ResetBestand as the starting point. Nothing
        /// in this class changes it after Init.
        /// </summary>
        public Dictionary<string, DisBestandItem> BestaendeLoaded { get; private set; }

        #endregion

        /// <summary>
        /// Receipts grouped under the same key as Bestaende. Each list keeps the order returned by
        /// GetZugaenge, and NextZugang relies on that order when it takes the first later receipt.
        /// </summary>
        private Dictionary<string, List<DisZugangItem>> _zugaenge;
        /// <summary>
        /// Articles keyed as "artikelnummer:auspraegungId" in lower case, with no location. Lookups
        /// throw KeyNotFoundException when a stock row has no matching article.
        /// </summary>
        private Dictionary<string, DisArtikel> _artikelItems;
        private MandantConfig _manConfig;
        private static Logger _logger = LogManager.GetCurrentClassLogger();

        public DisBestandManager(MandantConfig manConfig)
        {
            this._manConfig = manConfig;
        }

        public void Init(IDbConnection conn, IDbTransaction trans, short manId, IEnumerable<DisArtikel> artikelItems)
        {
            // ToDictionary throws ArgumentException if two rows give the same key, for example
            // article numbers that differ only in case or trailing spaces.
            this.Bestaende = DisBestandData.Get(conn, trans, manId).ToDictionary(i => ArtikelStandortKey(i.Artikelnummer, i.AuspraegungID, i.Standort));

            this.BestaendeLoaded = new Dictionary<string, DisBestandItem>();
            // Each entry is cloned so that the baseline holds different objects from the working
            // dictionary.
            foreach (var kv in Bestaende) BestaendeLoaded.Add(kv.Key, kv.Value.Clone());

            // The group key is trimmed and lower-cased here, and ArtikelStandortKey does the same
            // again. So "ABC " and "abc" with variant 5 at "L1" fall into one group, "abc:5:l1".
            this._zugaenge = DisBestandData.GetZugaenge(conn, trans, manId)
                                   .GroupBy(g => new { Artikelnummer = g.Artikelnummer.ToLower().Trim(),
                                                       AuspraegungID = g.AuspraegungID,
                                                       Standort = g.Standort.ToLower().Trim() })
                                   .ToDictionary(d => ArtikelStandortKey(d.Key.Artikelnummer, d.Key.AuspraegungID, d.Key.Standort), d => d.ToList());

            // Duplicate article and variant pairs throw here.
            this._artikelItems = artikelItems.ToDictionary(i => $"{i.Artikelnummer.Trim()}:{i.AuspraegungID}".ToLower());

            // InitBestand must run last, because it reads both _artikelItems and _zugaenge.
            this.InitBestand();

        }

        /// <summary>
        /// For example, ("A100 ", 3, " Lager") gives "a100:3:lager".
        /// </summary>
        private string ArtikelStandortKey(string artikelnummer, int auspraegungId, string standort)
        {
            return $"{artikelnummer.Trim()}:{auspraegungId}:{standort.Trim()}".ToLower();
        }

        /// <summary>
        /// Available stock is stock minus blocked quantity plus open RAV quantity, for example 100
        /// − 10 + 5 = 95. The RAV quantity is also added as a batch with a unique name and no
        /// expiry. Items without a re-availability date also lose their safety stock and get the
        /// date of their latest receipt.
        /// </summary>
        private void InitBestand()
        {
            var sw = new DebugStopwatch();
            sw.Start();
            foreach (DisBestandItem bestand in Bestaende.Values)
            {
                bestand.BestandBasis = bestand.BestandBasis.GetValueOrDefault() - bestand.MengeGesperrtBasis.GetValueOrDefault();
                bestand.BestandBasis = bestand.BestandBasis.GetValueOrDefault() + bestand.MengeFromRavOffenBisWiederVerfuegbar.GetValueOrDefault();
                var key = $"{bestand.Artikelnummer.Trim()}:{bestand.AuspraegungID}".ToLower();
                // This lookup throws if no article matches the stock row.
                var artikel = this._artikelItems[key];
                bestand.Chargen.Add(new DisBestandChargeItem()
                {
                    Artikelnummer = bestand.Artikelnummer,
                    AuspraegungID = bestand.AuspraegungID,
                    Mandant = bestand.Mandant,
                    Standort = bestand.Standort,
                    Charge = $"RAVOffenCharge {Guid.NewGuid().ToString()}",
                    Verfallsdatum = DateTime.MaxValue,
                    BestandBasis = bestand.MengeFromRavOffenBisWiederVerfuegbar.GetValueOrDefault()
                });

                if (bestand.WiederVerfuegbarDatum == null)
                {
                    bestand.BestandBasis = bestand.BestandBasis.GetValueOrDefault() - bestand.SicherheitsMenge.GetValueOrDefault();
                    // Once zeroed, GetSicherheitsMenge returns 0 for this entry.
                    bestand.SicherheitsMenge = 0;
                    // If the key has no receipts, MaxZugangDate keeps its loaded value.
                    if (this._zugaenge.TryGetValue(bestand.CollectionKey, out var zugaenge))
                        bestand.MaxZugangDate = zugaenge.Max(z => z.Bewegungsdatum.GetValueOrDefault());
                }
            }
            sw.Stop();
            sw.LogDuration(DisBestandManager._logger, "PrepareBestand");
        }

        /// <summary>
        /// Overwrites the working stock with the item's UnterdeckungRWDatum and raises negative
        /// values to zero. A null value stays null, because null &lt; 0 is false.
        /// </summary>
        internal void SetTopLevelBestand(AutoDispoItem item)
        {
            var key = ArtikelStandortKey(item.Artikelnummer, item.AuspraegungID.GetValueOrDefault(), item.Standort);
            var bestand = this.Bestaende[key];
            bestand.BestandBasis = item.UnterdeckungRWDatum;
            if (bestand.BestandBasis < 0) bestand.BestandBasis = 0;
        }

        /// <summary>
        /// Replaces each entry with a fresh clone so a later run does not change the saved starting
        /// state, then prepares the clones as Init does.
        /// </summary>
        internal void ResetBestand()
        {
            // Clear keeps the same dictionary instance, so existing references to Bestaende stay
            // valid.
            this.Bestaende.Clear();
            foreach (var kv in BestaendeLoaded) this.Bestaende.Add(kv.Key, kv.Value.Clone());
            this.InitBestand();
        }

        /// <summary>
        /// Returns 0 for entries whose safety stock InitBestand already deducted, which are those
        /// without a re-availability date.
        /// </summary>
        internal decimal GetSicherheitsMenge(AutoDispoItem item)
        {
            var key = ArtikelStandortKey(item.Artikelnummer, item.AuspraegungID.GetValueOrDefault(), item.Standort);
            return this.Bestaende[key].SicherheitsMenge.GetValueOrDefault();
        }

        /// <summary>
        /// Walks the items in order, and each pull changes the stock seen by later items.
        /// ressErsetzt holds only the result of the last SwitchAuftrag call. deffizit becomes true
        /// once any item is marked not available.
        /// </summary>
        internal void DistributeBestand(AutoDispoItemCollection auftraege, List<AutoDispoItem> items, RessSwitchManager ressSwitchManager, out bool ressErsetzt, out bool deffizit)
        {
            ressErsetzt = false;
            deffizit = false;

            for (var i = 0; i < items.Count; i++)
            {
                var item = items[i];

                //Reserved Bestand an Topleveln wiederherstellen, die Unterdeckung haben, da unterdeckung immer von Leiteraufträgen kommt
                if (item.NichtVerfuegbar.HasValue && item.MengeBasisRequired - item.NichtVerfuegbar.GetValueOrDefault() < 0)
                {
                    // Only items with positive MengeFromBestand give their reserved batches back
                    // to the stock.
                    var reserved = item.MengeFromBestand.GetValueOrDefault();
                    if (reserved > 0)
                        this.PushBestand(item.Artikelnummer, item.AuspraegungID.GetValueOrDefault(), item.Standort, item.BestaendeReserved);
                }

                // With 50 required and 20 not available, 30 is pulled. With 60 not available the
                // result is −10, and the item is skipped.
                var mengeOffen = item.MengeBasisRequired - item.NichtVerfuegbar.GetValueOrDefault();

                if (mengeOffen <= 0) continue;

                // The pull horizon is the due date plus Planungszyklus days. For example, the 1st
                // plus 7 gives the 8th, and receipts up to that date count as stock.
                var bedarfsterminOffsetDays = item.Sollendetermin.GetValueOrDefault().AddDays((double)item.Planungszyklus.GetValueOrDefault());

                var items2 = this.PullbestandInternal(item.Artikelnummer, item.AuspraegungID.GetValueOrDefault(), item.Standort,
                                                      bedarfsterminOffsetDays,
                                                      mengeOffen, out var bestandItem);

                if (items2.Any())
                    item.AddMengeFromBestand(items2);

                var menge = items2.Sum(b => b.Menge);
                // The value is reset to the full requirement, so the checks below compare against
                // the whole demand and not the remainder.
                mengeOffen = item.MengeBasisRequired;

                // A null WiederVerfuegbarDatum makes this comparison false.
                if (item.WiederVerfuegbarDatum > item.Sollstarttermin && mengeOffen > 0)
                {
                    item.SetMengeNichtVerfuegbar(mengeOffen);
                    deffizit = true;
                }

                // This branch runs when pulled stock falls short, the due date lies after the last
                // receipt and a resource replacement date is set. Top-level items are skipped.
                // Otherwise every item from this one to the end of the list is switched.
                if (menge < mengeOffen && item.Sollendetermin > bestandItem.MaxZugangDate && item.PpsRessourceErsetztDatum != null)
                {
                    if (item.Parent == null)
                        continue;

                    for (int j = i; j < items.Count; j++)
                    {
                        var switchitem = items[j];
                        ressErsetzt = ressSwitchManager.SwitchAuftrag(auftraege, switchitem, RessListeSwitchMode.RessExhaustion);
                    }

                }
            }
        }

        /// <summary>
        /// Returns the first receipt in list order dated after termin. Returns null when there is
        /// none or the key has no receipts.
        /// </summary>
        internal DateTime? NextZugang(string artikel, int auspraegungId, string standort, DateTime termin)
        {
            var key = $"{artikel.Trim()}:{auspraegungId}:{standort.Trim()}".ToLower();
            if (!_zugaenge.ContainsKey(key)) return null;
            var zugang = _zugaenge[key].FirstOrDefault(z => z.Bewegungsdatum > termin);
            return zugang?.Bewegungsdatum;
        }

        /// <summary>
        /// Adds each reserved quantity back onto the working stock through AddBestand.
        /// </summary>
        private void PushBestand(string artikel, int auspraegungId, string standort, BestandCollection menge)
        {
            var key = $"{artikel.Trim()}:{auspraegungId}:{standort.Trim()}".ToLower();
            var bestand = this.Bestaende[key];
            foreach (var kv in menge) bestand.AddBestand(kv.Value);
        }

        /// <summary>
        /// First brings the stock forward to forTerminGeplant: receipts dated after the stock's
        /// Termin and up to the horizon are added to BestandBasis, and for batch-tracked articles
        /// also as batches. Then GetBestand chooses the quantities.
        /// </summary>
        private List<BestandItem> PullbestandInternal(string artikel, int auspraegungId, string standort, DateTime forTerminGeplant, decimal mengeRequired, out DisBestandItem bestandItem)
        {
            var key = $"{artikel.Trim()}:{auspraegungId}:{standort.Trim()}".ToLower();
            decimal bestandBasis = 0;
            var bestand = this.Bestaende[key];
            bestandItem = bestand;
            bestandBasis = bestand.BestandBasis.GetValueOrDefault();

            var artikelItem = this._artikelItems[$"{artikel.Trim()}:{auspraegungId}".ToLower()];

            // A null Termin makes both comparisons false, so no receipts are added.
            if (bestand.Termin < forTerminGeplant && bestand.Termin < bestand.MaxZugangDate)
            {
                // The deferred Where query runs again for Any, for the loop and for Sum.
                var zugaenge = this._zugaenge[key].Where(z => z.Bewegungsdatum.GetValueOrDefault() > bestand.Termin.GetValueOrDefault() && z.Bewegungsdatum <= forTerminGeplant);
                if (zugaenge.Any() && artikelItem.Chargenpflicht.GetValueOrDefault() > 0)
                {
                    foreach (var z in zugaenge)
                    {
                        var charge = new DisBestandChargeItem
                        {
                            Artikelnummer = artikel,
                            AuspraegungID = auspraegungId,
                            Standort = standort,
                            Charge = $"{artikel.Trim()}:{auspraegungId}:{standort.Trim()} Zugang: {z.Bewegungsdatum.GetValueOrDefault().ToString("dd.MM.yyyy")}",
                            BestandBasis = z.MengeBasis,
                            Verfallsdatum = z.Bewegungsdatum.GetValueOrDefault().AddDays((double)artikelItem.RestlaufzeitGewoehlich),
                        };
                        // A shelf life of 0 gives an expiry 999 days after the receipt instead of
                        // on the receipt date.
                        if (artikelItem.RestlaufzeitGewoehlich == 0)
                            charge.Verfallsdatum = z.Bewegungsdatum.GetValueOrDefault().AddDays(999);
                        bestand.Chargen.Add(charge);
                    }
                }
                bestandBasis += zugaenge.Sum(z => z.MengeBasis.GetValueOrDefault());
                bestand.BestandBasis = bestandBasis;
            }
            return bestand.GetBestand(mengeRequired, forTerminGeplant, artikelItem.Chargenpflicht.GetValueOrDefault(), this._manConfig.MhdAusschliessen);
        }

        /// <summary>
        /// Rows for the client are deleted first, so with MhdAusschliessen off the table is left
        /// empty for that client. Otherwise one row is written for each batch with positive stock
        /// whose expiry lies before the stock's Termin.
        /// </summary>
        internal void SaveVerfall(IDbConnection conn, IDbTransaction trans, short manId)
        {
            MHDVerfallData.Delete(conn, trans, manId);

            if (!this._manConfig.MhdAusschliessen) return;

            foreach (var best in this.Bestaende.Values.Where(b => b.Chargen.Any(c => c.BestandBasis > 0 && b.Termin > c.Verfallsdatum)))
            {
                foreach (var c in best.Chargen.Where(c => c.BestandBasis > 0 && best.Termin > c.Verfallsdatum))
                {
                    var item = new MHDVerfallItem
                    {
                        Mandant = best.Mandant,
                        Artikelnummer = best.Artikelnummer,
                        AuspraegungID = best.AuspraegungID,
                        Standort = best.Standort,
                        Charge = c.Charge,
                        Mhd = c.Verfallsdatum.GetValueOrDefault(),
                        BestandVerfall = c.BestandBasis.GetValueOrDefault(),
                    };
                    // Upsert adds to an existing row with the same key, so batches with the same
                    // name accumulate.
                    MHDVerfallData.Upsert(conn, trans, item);
                }
            }
        }

    }


    /// <summary>
    /// Dapper helpers for the batch stock and expiry tables, all run inside the caller's
    /// transaction.
    /// </summary>
    public static class MHDVerfallData
    {

        public static IEnumerable<DisBestandChargeItem> GetChargenBestand(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var query = "select * from abaDisLagerbestandChargen where Mandant = @mandant";
            return conn.Query<DisBestandChargeItem>(query, new { mandant = manId }, trans, commandType: CommandType.Text);
        }

        public static void Upsert(IDbConnection conn, IDbTransaction trans, MHDVerfallItem item)
        {
            // A T-SQL update-then-insert. If no row matches, @@ROWCOUNT is 0 and a row is
            // inserted. Mhd is written only on insert.
            var query = "update abaDisMHDVerfall set BestandVerfall = BestandVerfall + @BestandVerfall " +
                        " where Mandant = @Mandant and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungID and Standort = @Standort and Charge = @Charge; " +
                        " if (@@ROWCOUNT = 0) "+
                        " begin " +
                        " insert into abaDisMHDVerfall(Mandant, Artikelnummer, AuspraegungID, Standort, Charge, Mhd, BestandVerfall) values (@Mandant, @Artikelnummer, @AuspraegungID, @Standort, @Charge, @Mhd, @BestandVerfall)" +
                        " end";
            // Query runs the statements even though they return no rows.
            conn.Query<DisBestandChargeItem>(query, item, trans, commandType: CommandType.Text);
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, MHDVerfallItem item)
        {
            var query = "insert into abaDisMHDVerfall(Mandant, Artikelnummer, AuspraegungID, Standort, Charge, Mhd, BestandVerfall)" +
                        " values (@Mandant, @Artikelnummer, @AuspraegungID, @Standort, @Charge, @Mhd, @BestandVerfall)";
            conn.Query<DisBestandChargeItem>(query, item, trans, commandType: CommandType.Text);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var query = "delete from abaDisMHDVerfall where Mandant = @mandant";
            conn.Query<DisBestandChargeItem>(query, new { mandant = manId }, trans, commandType: CommandType.Text);
        }
    }

    /// <summary>
    /// Row shape for abaDisMHDVerfall. The property names match the SQL parameter names used by
    /// Upsert and Insert.
    /// </summary>
    public class MHDVerfallItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Standort { get; set; }
        public string Charge { get; set; }
        public DateTime Mhd { get; set; }
        public decimal BestandVerfall { get; set; }
    }

}
