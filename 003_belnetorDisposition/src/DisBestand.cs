/*
 * Models stock and future receipts per article, variant and location for disposition, and hands
 * out quantities against demand. DisBestandData loads stock rows with their batch rows and the
 * receipt movements. DisBestandItem turns these into a list of BestandItem entries, each valid
 * from a date, and can also deduct directly from its own totals and batches. BestandCollection
 * merges such entries by key, and Pull serves a demand from the earliest-expiring entries already
 * valid at the demand date, optionally skipping expired ones and holding back safety stock.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;
using NLog;

namespace belnetor.Disposition
{
    /// <summary>
    /// One movement row from abavwDisBewegungenGemeinsam; when loaded by GetZugaenge it is a
    /// receipt with a positive base quantity.
    /// </summary>
    public class DisZugangItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Standort { get; set; }

        public DateTime? Bewegungsdatum { get; set; }
        public decimal? MengeBasis { get; set; }
        public decimal Type { get; set; }

        /// <summary>
        /// Lower-cased, untrimmed key of article, variant and location, used for grouping.
        /// </summary>
        [SqlIgnoreProperty]
        public string CollectionKey => $"{Artikelnummer}:{AuspraegungID}:{Standort}".ToLower();

        [SqlIgnoreProperty]
        public bool IsUsed { get; set; }

        /// <summary>
        /// Batch-managed articles get a synthetic batch name built from the key and the movement
        /// date. Expiry is the movement date plus RestlaufzeitGewoehlich days only when the article
        /// is batch-managed and that value is positive, and MaxValue otherwise; 30 days after a
        /// receipt on day D gives D + 30. A null date becomes DateTime.MinValue.
        /// </summary>
        public BestandItem ToBestandItem(DisArtikel artikelItem)
        {
            var charge = artikelItem.Chargenpflicht != 0
                ? $"{Artikelnummer.Trim()}:{AuspraegungID}:{Standort.Trim()}_Zugang:{Bewegungsdatum.GetValueOrDefault()}"
                : null;

            var verfallsDatum = (artikelItem.Chargenpflicht == 0 || artikelItem.RestlaufzeitGewoehlich <= 0)
                ? DateTime.MaxValue
                : Bewegungsdatum.GetValueOrDefault().AddDays(artikelItem.RestlaufzeitGewoehlich);

            return new BestandItem
                   {
                       Standort = Standort,
                       Charge = charge,
                       Verfallsdatum = verfallsDatum,
                       Menge = MengeBasis.GetValueOrDefault(),
                       ValidFrom = Bewegungsdatum.GetValueOrDefault()
                   };
        }
    }

    /// <summary>
    /// Current stock of one article, variant and location, with its batch rows, as loaded by
    /// DisBestandData.Get.
    /// </summary>
    public class DisBestandItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Standort { get; set; }
        public decimal? BestandBasis { get; set; }
        public decimal? MengeGesperrtBasis { get; set; }
        public decimal? MengeFromRavOffenBisWiederVerfuegbar { get; set; }
        public decimal? SicherheitsMenge { get; set; }
        public DateTime? WiederVerfuegbarDatum { get; set; }
        public DateTime? Termin { get; set; }

        [SqlIgnoreProperty]
        public string CollectionKey => $"{Artikelnummer.Trim()}:{AuspraegungID}:{Standort.Trim()}".ToLower();

        [SqlIgnoreProperty]
        public List<DisBestandChargeItem> Chargen { get; set; } = new List<DisBestandChargeItem>();

        [SqlIgnoreProperty]
        public List<BestandItem> Bestaende { get; set; } = new List<BestandItem>();

        /// <summary>
        /// Latest ValidFrom in Bestaende, set by InitBestaendeMitZukunft; it stays
        /// DateTime.MinValue when there are no receipts.
        /// </summary>
        [SqlIgnoreProperty]
        public DateTime MaxZugangDate { get; set; }

        /// <summary>
        /// Appends to Bestaende instead of replacing it, so calling it twice duplicates the
        /// entries.
        /// </summary>
        public void InitBestaendeMitZukunft(DisArtikel artikelItem, IEnumerable<DisZugangItem> zugaenge)
        {
            // For batch-managed articles it adds one entry per batch with its available quantity,
            // valid from the start. The open RAV quantity follows as its own never-expiring entry
            // under a unique GUID name, then one entry per receipt, valid from its movement date.
            if (artikelItem.Chargenpflicht != 0)
            {
                foreach (var charge in Chargen)
                {
                    Bestaende.Add(new BestandItem
                                  {
                                      Menge = charge.BestandBasisAvailable.GetValueOrDefault(),
                                      Charge = charge.Charge,
                                      Verfallsdatum = charge.Verfallsdatum,
                                      ValidFrom = DateTime.MinValue
                                  });
                }

                Bestaende.Add(new BestandItem
                              {
                                  Menge = MengeFromRavOffenBisWiederVerfuegbar.GetValueOrDefault(),
                                  Charge = $"RAVOffenCharge {Guid.NewGuid()}", 
                                  Verfallsdatum = DateTime.MaxValue,
                                  ValidFrom = DateTime.MinValue
                              });

                // Each receipt's name carries its date formatted as dd.MM.yyyy, and its expiry
                // follows the same rule as DisZugangItem.ToBestandItem.
                foreach (var zugang in zugaenge)
                {
                    Bestaende.Add(new BestandItem
                                  {
                                      Menge = zugang.MengeBasis.GetValueOrDefault(),
                                      Charge =
                                          $"{Artikelnummer.Trim()}:{AuspraegungID}:{Standort.Trim()} Zugang: {zugang.Bewegungsdatum.GetValueOrDefault().ToString("dd.MM.yyyy")}",
                                      Verfallsdatum = artikelItem.RestlaufzeitGewoehlich <= 0
                                          ? DateTime.MaxValue
                                          : zugang.Bewegungsdatum.GetValueOrDefault().AddDays(artikelItem.RestlaufzeitGewoehlich),
                                      ValidFrom = zugang.Bewegungsdatum.GetValueOrDefault()
                                  });
                }
            }
            else
            {
                // Without batches, the free stock becomes one never-expiring entry: stock minus
                // blocked plus open RAV quantity, for example 100 - 20 + 5 = 85.
                var bestand = BestandBasis.GetValueOrDefault() - MengeGesperrtBasis.GetValueOrDefault();
                bestand += MengeFromRavOffenBisWiederVerfuegbar.GetValueOrDefault();
                Bestaende.Add(new BestandItem
                              {
                                  Menge = bestand, 
                                  Verfallsdatum = DateTime.MaxValue,
                                  ValidFrom = DateTime.MinValue
                              });

                foreach (var zugang in zugaenge)
                {
                    Bestaende.Add(new BestandItem
                                  {
                                      Menge = zugang.MengeBasis.GetValueOrDefault(),
                                      Verfallsdatum = DateTime.MaxValue,
                                      ValidFrom = zugang.Bewegungsdatum.GetValueOrDefault()
                                  });
                }
            }

            // Bestaende always has at least one entry here, so Max does not throw on an empty
            // list.
            MaxZugangDate = Bestaende.Max(b => b.ValidFrom);
        }

        /// <summary>
        /// Adds to the total and, for a named batch, to the batch matched case-insensitively, or
        /// creates a new batch row with the entry's expiry. Nullable addition leaves a null total
        /// or a null batch quantity null.
        /// </summary>
        public void AddBestand(BestandItem bestand)
        {
            BestandBasis = BestandBasis + bestand.Menge;
            if (string.IsNullOrEmpty(bestand.Charge)) return;

            var charge = Chargen.FirstOrDefault(c => c.Charge.ToLower() == bestand.Charge.ToLower());
            if (charge != null)
            {
                charge.BestandBasis = charge.BestandBasis + (bestand.Menge);
            }
            else
            {
                Chargen.Add(new DisBestandChargeItem
                            {
                                Artikelnummer = Artikelnummer,
                                AuspraegungID = AuspraegungID,
                                Mandant = Mandant,
                                Standort = Standort,
                                Charge = bestand.Charge,
                                BestandBasis = bestand.Menge,
                                Verfallsdatum = bestand.Verfallsdatum
                            });
            }
        }

        /// <summary>
        /// Deducts required from this item's own totals: stock without batches in one piece, batch
        /// stock with the earliest expiry first. Returns the quantities taken; their sum is below
        /// required when stock runs out, so callers must compare. Throws when required is zero or
        /// negative.
        /// </summary>
        public List<BestandItem> GetBestand(decimal required, DateTime termin, int chargenPflicht, bool mhdAusschliessen)
        {
            if (required <= 0) throw new ArgumentException("Required must be greater or equal 0");
            var results = new List<BestandItem>();
            // The stock date only moves forward: the receipts up to it are in the stock already, so
            // a pull for an earlier date must not let them be added again.
            if (termin > Termin.GetValueOrDefault())
                Termin = termin;

            if (chargenPflicht == 0)
            {
                if (required <= BestandBasis.GetValueOrDefault())
                {
                    BestandBasis = BestandBasis.GetValueOrDefault() - required;
                    results.Add(new BestandItem
                                {
                                    Standort = Standort,
                                    Menge = required,
                                });
                    return results;
                }

                // If stock is 30 and required is 50, this returns one entry of 30 and leaves stock
                // at 0.
                results.Add(new BestandItem
                            {
                                Standort = Standort,
                                Menge = BestandBasis.GetValueOrDefault(),
                            });
                BestandBasis = 0;
                return results;
            }

            // Only batches with available stock are used, earliest expiry first; a null expiry
            // sorts before any date.
            IOrderedEnumerable<DisBestandChargeItem> orderedChargen =
                Chargen.Where(c => c.BestandBasisAvailable.GetValueOrDefault() > 0)
                       .OrderBy(c => c.Verfallsdatum);

            // Optionally drops batches that expire before the demand date; a null expiry always
            // stays.
            if (mhdAusschliessen)
                orderedChargen = orderedChargen.Where(c => c.Verfallsdatum == null || c.Verfallsdatum >= termin)
                                               .OrderBy(c => c.Verfallsdatum);

            // Batches of 10 and 25 with required 30 take all 10 from the first and 20 from the
            // second.
            foreach (var charge in orderedChargen)
            {
                if (charge.BestandBasisAvailable.GetValueOrDefault() >= required)
                {
                    charge.BestandBasis = charge.BestandBasis - required;
                    BestandBasis = BestandBasis - required;
                    results.Add(new BestandItem
                    {
                        Standort = Standort,
                        Menge = required,
                        Charge = charge.Charge,
                        Verfallsdatum = charge.Verfallsdatum
                    });
                    return results;
                }

                // The available amount is read before the batch is reduced, so the same value
                // comes off the total, the remaining demand and the batch.
                var verfuegbar = charge.BestandBasisAvailable.GetValueOrDefault();
                BestandBasis = BestandBasis - verfuegbar;
                required -= verfuegbar;
                results.Add(new BestandItem
                            {
                                Standort = Standort,
                                Menge = verfuegbar,
                                Charge = charge.Charge,
                                Verfallsdatum = charge.Verfallsdatum
                            });
                charge.BestandBasis = charge.BestandBasis - verfuegbar;
            }

            return results;
        }

        /// <summary>
        /// MemberwiseClone copies the scalars, then Chargen and Bestaende get new lists filled with
        /// each element's Clone. Adding or removing entries on the clone therefore leaves this
        /// item's lists unchanged.
        /// </summary>
        public DisBestandItem Clone()
        {
            var clone = (DisBestandItem) MemberwiseClone();
            clone.Chargen = new List<DisBestandChargeItem>();
            foreach (var charge in Chargen)
                clone.Chargen.Add(charge.Clone());
            clone.Bestaende = new List<BestandItem>();
            foreach (var bestand in Bestaende)
                clone.Bestaende.Add(bestand.Clone());

            return clone;
        }

        /// <summary>
        /// Snapshot of current stock without future receipts, valid from the start. It branches on
        /// whether batch rows exist, not on the article's Chargenpflicht.
        /// </summary>
        public List<BestandItem> ToBestandItems()
        {
            List<BestandItem> results = new List<BestandItem>();
            if (Chargen.Any())
            {
                foreach (var charge in Chargen)
                {
                    results.Add(new BestandItem
                                {
                                    Standort = Standort,
                                    Charge = charge.Charge, 
                                    Menge = charge.BestandBasisAvailable.GetValueOrDefault(),
                                    Verfallsdatum = charge.Verfallsdatum,
                                    ValidFrom = DateTime.MinValue
                                });
                }

                results.Add(new BestandItem
                            {
                                Standort = Standort,
                                Charge = $"RAVOffenCharge {Guid.NewGuid()}",
                                Menge = MengeFromRavOffenBisWiederVerfuegbar.GetValueOrDefault(),
                                Verfallsdatum = DateTime.MaxValue,
                                ValidFrom = DateTime.MinValue
                            });
            }
            else
            {
                var bestand = BestandBasis.GetValueOrDefault() - MengeGesperrtBasis.GetValueOrDefault();
                bestand += MengeFromRavOffenBisWiederVerfuegbar.GetValueOrDefault();

                results.Add(new BestandItem
                            {
                                Standort = Standort,
                                Charge = null,
                                Menge = bestand, 
                                Verfallsdatum = DateTime.MaxValue,
                                ValidFrom = DateTime.MinValue
                            });
            }

            return results;
        }
    }

    /// <summary>
    /// Stock entries for one key, merged by BestandItem.CollectionKey, from which demand is pulled.
    /// </summary>
    public class BestandCollection : Dictionary<string, BestandItem>
    {
        private static Logger _logger = LogManager.GetCurrentClassLogger();

        public bool IsBlockedBySicherheitsBestand { get; set; }
        public string CollectionKey { get; set; }
        public DateTime MaxZugangDate { get; set; }
        public decimal? SicherheitsMenge { get; set; }
        public DateTime? WiederVerfuegbarDatum { get; set; }

        public BestandCollection(string key)
        {
            CollectionKey = key;
        }

        /// <summary>
        /// Serves menge from entries with a positive quantity that are already valid at termin,
        /// earliest expiry first, optionally excluding entries expired by termin. Returns clones of
        /// the amounts taken while reducing the stored entries. The sum of the results is below
        /// menge when stock runs short.
        /// </summary>
        public List<BestandItem> Pull(decimal menge, DateTime termin, bool mhdAusschlissen)
        {
            List<BestandItem> results = new List<BestandItem>();
            var sources = Values.Where(b => b.Menge > 0 && b.ValidFrom <= termin);
            if (mhdAusschlissen) sources = sources.Where(b => b.Verfallsdatum == null || b.Verfallsdatum >= termin);
            // OrderBy buffers the filtered entries on first enumeration, so zeroing quantities in
            // the loop does not change which entries are visited. Sum and foreach each enumerate
            // the query separately.
            sources = sources.OrderBy(b => b.Verfallsdatum);

            // Safety stock is held back. With 50 available, safety 20 and a request of 40, the
            // request is capped to 30; with 15 available, nothing is returned.
            if (IsBlockedBySicherheitsBestand)
            {
                var available = sources.Sum(b => b.Menge) - SicherheitsMenge.GetValueOrDefault();
                if (available <= 0)
                    return results;
                if (available < menge)
                    menge = available;
            }

            foreach (var bestand in sources)
            {
                // A partial take clones the entry with the taken amount. A full take clones it
                // before zeroing, so the result keeps the quantity taken.
                if (bestand.Menge >= menge)
                {
                    var bestandRest = bestand.Clone();
                    bestandRest.Menge = menge;

                    results.Add(bestandRest);

                    bestand.Menge -= menge;
                    return results;
                }

                results.Add(bestand.Clone());
                menge -= bestand.Menge;
                bestand.Menge = 0;
            }

            return results;
        }

        /// <summary>
        /// An existing key gets the quantity added to its stored entry. A new key stores a clone,
        /// so later changes to the argument do not reach the collection.
        /// </summary>
        public void AddBestand(BestandItem bestand)
        {
            if (TryGetValue(bestand.CollectionKey(), out var item))
            {
                item.Menge += bestand.Menge;
                return;
            }
            
            Add(bestand.CollectionKey(), bestand.Clone());
        }

        public void AddBestaende(IEnumerable<BestandItem> bestande)
        {
            foreach (var bestand in bestande)
                AddBestand(bestand);
        }

        /// <summary>
        /// Trims the collection so that entries valid at zuTermin sum to bestand, pulling the
        /// excess earliest expiry first without the expiry filter; 120 available with bestand 100
        /// pulls 20. A negative bestand counts as 0. Pull still applies the safety stock cap when
        /// IsBlockedBySicherheitsBestand is set, so less may be removed.
        /// </summary>
        public void SetTopLevelBestand(decimal bestand, DateTime zuTermin)
        {
            if (bestand < 0) bestand = 0;
            var available = Values.Where(b => b.Menge > 0 && b.ValidFrom <= zuTermin).Sum(b => b.Menge);
            var rest = available - bestand;

            if (available < bestand)
                _logger.Error("BestandCollection " + CollectionKey + ". Something wrong with bestand, total is less than expected top level Bestand");
            //take rest of bestand from this collection
            if (rest > 0)
                Pull(rest, zuTermin, false);
        }
    }

    public static class DisBestandData
    {
        /// <summary>
        /// Joins stock to article statistics on Mandant, article, variant and location. The open
        /// RAV quantity is filled only when WiederVerfuegbarDatum is set, with null counted as 0,
        /// and is null otherwise. Termin is today's date.
        /// </summary>
        private static readonly string _bestandSql =
            @"select lb.Mandant, lb.Artikelnummer, lb.AuspraegungID, lb.Standort, lb.BestandBasis, lb.MengeGesperrtBasis
                   , case when not s.WiederVerfuegbarDatum is null then isnull(s.RavMengeOffenVorWiederVerfuegbar, 0) else null end MengeFromRavOffenBisWiederVerfuegbar
                   , s.SicherheitsMenge, s.WiederVerfuegbarDatum
                   , cast(getdate() as date) Termin, cast(getdate() - 1000 as date) VaidFrom
                from abaDisLagerbestand lb 
                 inner join abaDisArtikelStatistik s 
                   on lb.Mandant = s.Mandant and lb.Artikelnummer = s.Artikelnummer 
                  and lb.AuspraegungID = s.AuspraegungID and lb.Standort = s.Standort
                where s.Mandant = @manId";

        /// <summary>
        /// Loads all batch rows for the Mandant once and gives each stock row the batches with
        /// exactly equal article, variant and location. Dapper buffers by default, so the assigned
        /// lists persist in the returned collection.
        /// </summary>
        public static IEnumerable<DisBestandItem> Get(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var bestaende = conn.Query<DisBestandItem>(_bestandSql, new {manId}, trans);
            var chargenBestaende = conn.Query<DisBestandChargeItem>("select * from abaDisLagerbestandChargen where Mandant = @mandant", new {mandant = manId}, trans);
            foreach (var bestand in bestaende)
            {
                bestand.Chargen = chargenBestaende.Where(c => c.Artikelnummer == bestand.Artikelnummer 
                                                              && c.AuspraegungID == bestand.AuspraegungID
                                                              && c.Standort == bestand.Standort).ToList();
            }

            return bestaende;
        }

        public static IEnumerable<DisBestandChargeItem> GetChargenBestand(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var sql = @"select * from abaDisLagerbestandChargen where Mandant = @mandant";
            var bestaende = conn.Query<DisBestandChargeItem>(sql, new {mandant = manId}, trans);
            
            return bestaende;
        }

        /// <summary>
        /// Only movements with a positive base quantity, that is, receipts.
        /// </summary>
        public static IEnumerable<DisZugangItem> GetZugaenge(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var selectSql = @"select * from abavwDisBewegungenGemeinsam b where Mandant = @mandant and b.MengeBasis > 0";
            var zugaenge = conn.Query<DisZugangItem>(selectSql, new {mandant = manId}, trans);

            return zugaenge;
        }

        /// <summary>
        /// Movements with Type 70, ordered by article and variant.
        /// </summary>
        public static IEnumerable<DisZugangItem> GetPPSMaAbgaenge(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var selectSql = @"select * from abavwDisBewegungenGemeinsam b where Mandant = @mandant and Type = 70 order by Artikelnummer, AuspraegungId";
            var zugaenge = conn.Query<DisZugangItem>(selectSql, new {mandant = manId}, trans);

            return zugaenge;
        }
    }
}
