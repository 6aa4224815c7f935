/*
 * Keeps pallet data (shipping units with positions, charges, serial numbers and load carriers)
 * attached to a production feedback and moves it between memory and five abaPps tables keyed by
 * Mandant and RueckmeldungID. The working state lives in the feedback's GarritixProperties:
 * GetPaletten loads the collection on first use and stores a clone of it next to it, and
 * AddPalette and RemovePalette then edit that cached collection and rebuild Meldung. Loading reads
 * each table separately and then hangs the child rows onto their parents in memory. Insert writes
 * the cached collection inside one transaction, Delete removes all rows of a feedback, and the
 * last two methods are read queries joining pallets with feedbacks.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using Dapper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Sage100.Wawi.RENROZO.Paletten;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public static class PalettenDataPps
    {
        #region private classes
        /// <summary>
        /// These private subclasses only add RueckmeldungID, so rows read with select * keep the
        /// feedback they belong to and can be matched to their parent rows during distribution.
        /// </summary>
        private class PpsPaletteItem : PaletteItem
        {
            public int RueckmeldungID { get; set; }
        }
        private class PpsPalettePosItem : PalettePosItem
        {
            public int RueckmeldungID { get; set; }
        }
        private class PpsPalettePosChargenItem : PalettePosChargeItem
        {
            public int RueckmeldungID { get; set; }
        }
        private class PpsPalettePosSerienNrItem : PalettePosSerienNummerItem
        {
            public int RueckmeldungID { get; set; }
        }
        private class PpsPaletteLadungstraegerItem : LadungstraegerItem
        {
            public int RueckmeldungID { get; set; }
        }
        #endregion

        #region Basic part

        /// <summary>
        /// One PalettenManager is created per feedback entry on first access and reused afterwards;
        /// it is kept in GarritixProperties under the same key SetPalettenManager writes.
        /// </summary>
        public static PalettenManager GetPalettenManager(Mandant man, Rueckmeldung rueckmeldung)
        {
            // The manager is built with a fresh BehaviorConfig and the employee number looked up
            // from the current user name; a manager stored earlier under this key through
            // SetPalettenManager is used instead.
            if (!rueckmeldung.GarritixProperties.ExistParameter("belnetorPalettenManagerNew"))
                rueckmeldung.GarritixProperties.ObjectValues["belnetorPalettenManagerNew"] =
                    new PalettenManager(man,
                    new BehaviorConfig(), man.GetMitarbeiternummer(man.Benutzer.Name));

            // The as cast gives null if some other type was stored under this key.
            return rueckmeldung.GarritixProperties.ObjectValues["belnetorPalettenManagerNew"] as PalettenManager;
        }

        public static void SetPalettenManager(Rueckmeldung rueckmeldung, PalettenManager palMgr)
        {
            // Replaces any manager already stored for this feedback; null throws
            // ArgumentNullException naming PalettenManager.
            rueckmeldung.GarritixProperties.ObjectValues["belnetorPalettenManagerNew"] =
                     palMgr ?? throw new ArgumentNullException("PalettenManager");
        }

        #endregion

        #region public methods
        /// <summary>
        /// Adds a PaletteItem to the PaletteItemCollection kept on the Rueckmeldung. If an item with the same key
        /// already exists, the new one is merged into it. The collection is persisted into the database by
        /// Insert(Mandant man, Rueckmeldung rueckmeldung).
        /// </summary>
        /// <param name="man">The Mandant.</param>
        /// <param name="palette">The Instance of PalletteItem.</param>
        /// <param name="rueckmeldung">The Rueckmeldung</param>
        public static void AddPalette(Mandant man, PaletteItem palette, Rueckmeldung rueckmeldung)
        {
            // GetPaletten reads from the database on first use, so for a saved feedback a new
            // pallet can be merged into one that was loaded.
            var palCol = GetPaletten(man, rueckmeldung);
            if (palCol.Contains(palette.CollectionKey))
            {
                // The existing instance stays in the collection and takes the new data through
                // Merge; the passed object itself is not stored.
                palCol[palette.CollectionKey].Merge(palette);
            }
            else
            {
                palCol.Add(palette);
            }



            // Meldung is rebuilt from all keys in the collection, e.g. keys 101 and 102 give
            // "Versandeinheit(en): 101, 102".
            rueckmeldung.Meldung = "Versandeinheit(en): " + string.Join(", ", palCol.Select(p => p.CollectionKey));

        }

        public static void RemovePalette(Mandant man, PaletteItem palette, Rueckmeldung rueckmeldung)
        {
            var palCol = GetPaletten(man, rueckmeldung);
            // After Extract, Meldung lists only the remaining keys; with none left it ends in
            // "Versandeinheit(en): " and nothing after it.
            palCol.Extract(palette);
            rueckmeldung.Meldung = "Versandeinheit(en): " + string.Join(", ", palCol.Select(p => p.CollectionKey));

        }

        public static PaletteItemCollection GetPaletten(Mandant man, Rueckmeldung rueckmeldung)
        {

            // Once cached, the same collection instance is returned to every caller, so edits stay
            // in memory until Insert writes them.
            if (rueckmeldung.GarritixProperties.ExistParameter("belnetorPaletteItemCollection"))
                return (PaletteItemCollection)rueckmeldung.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"];
            else
            {
                var paletten = new PaletteItemCollection();
                // A handle of 0 means no stored rows can exist yet, so no query is run and the
                // collection starts empty.
                if (rueckmeldung.RueckmeldungsHandle != 0)
                    paletten.AddRange(Get(man, rueckmeldung.RueckmeldungsHandle));

                rueckmeldung.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"] = paletten;
                // A Clone of the collection as read is stored under a second key, apart from the
                // working collection that AddPalette and RemovePalette change.
                rueckmeldung.GarritixProperties.ObjectValues["belnetorPaletteItemCollectionLoaded"] = paletten.Clone();
                return (PaletteItemCollection)rueckmeldung.GarritixProperties.ObjectValues["belnetorPaletteItemCollection"];
            }
        }



        internal static void AddPalPosReference(Mandant man, PalPosReferenceItem palPosReference, Rueckmeldung rm)
        {
            // Add does no duplicate check, so the same reference can be listed twice.
            GetPalPosReferences(man, rm).Add(palPosReference);
        }

        private static List<PalPosReferenceItem> GetPalPosReferences(Mandant man, Rueckmeldung rm)
        {
            // The reference list is built from the pallets only on first request; pallets added
            // later through AddPalette do not show up in it unless added here as well.
            if (!rm.GarritixProperties.ExistParameter("abaPalPosRefItems"))
            {
                var paletten = GetPaletten(man, rm);
                var palPosRefs = paletten.ToPalPosReferences();
                rm.GarritixProperties.ObjectValues["abaPalPosRefItems"] = palPosRefs;
                // The Loaded copy holds cloned elements, so changes to items of the working list
                // do not reach it.
                rm.GarritixProperties.ObjectValues["abaPalPosRefItemsLoaded"] = palPosRefs.Select(x => x.Clone()).ToList();
            }
            return (List<PalPosReferenceItem>)rm.GarritixProperties.ObjectValues["abaPalPosRefItems"];
        }

        #endregion

        #region private methods
        /// <summary>
        /// For each position, the charge rows with the same Versandeinheit, Belegjahr, StID and
        /// RueckmeldungID are appended; the scan runs over all charges per position, and a charge
        /// matching no position is attached nowhere.
        /// </summary>
        private static void DistributeChargen(IEnumerable<PpsPalettePosItem> palPositionen, IEnumerable<PpsPalettePosChargenItem> chargen)
        {
            foreach (var palPos in palPositionen)
            {
                palPos.Chargen.AddRange(chargen.Where(b =>
                            b.Versandeinheit == palPos.Versandeinheit &&
                            b.Belegjahr == palPos.Belegjahr &&
                            b.StID == palPos.StID &&
                            b.RueckmeldungID == palPos.RueckmeldungID
                    ));
            }
        }


        /// <summary>
        /// Same matching as for charges, on Versandeinheit, Belegjahr, StID and RueckmeldungID,
        /// applied to serial number rows.
        /// </summary>
        private static void DistributeSeriennummern(IEnumerable<PpsPalettePosItem> palPositionen, IEnumerable<PpsPalettePosSerienNrItem> serienNrn)
        {
            foreach (var palPos in palPositionen)
            {
                palPos.Seriennummern.AddRange(serienNrn.Where(b =>
                            b.Versandeinheit == palPos.Versandeinheit &&
                            b.Belegjahr == palPos.Belegjahr &&
                            b.StID == palPos.StID &&
                            b.RueckmeldungID == palPos.RueckmeldungID
                    ));
            }
        }

        /// <summary>
        /// Load carriers are matched to a pallet without StID, only by Versandeinheit, BelegJahr
        /// and RueckmeldungID, so they attach to the pallet and not to a position.
        /// </summary>
        private static void DistributeLadungdstrager(IEnumerable<PpsPaletteItem> paletten, IEnumerable<PpsPaletteLadungstraegerItem> lts)
        {
            foreach (var pal in paletten)
            {
                pal.LadungstraegerCol.AddRange(lts.Where(b =>
                    b.Versandeinheit == pal.Versandeinheit &&
                    b.BelegJahr == pal.Belegjahr &&
                    b.RueckmeldungID == pal.RueckmeldungID
                    ));
            }
        }

        /// <summary>
        /// Children are positions of the same unit, year and feedback whose ReferenzStID equals
        /// this position's StID; each child takes over the parent's ParentPalette and is searched
        /// for its own children, so depth follows the chain of ReferenzStID values.
        /// </summary>
        private static void DistributeSubPositionen(PpsPalettePosItem palPos, IEnumerable<PpsPalettePosItem> positionen)
        {
            foreach (var subPos in positionen.Where(b => 
                        b.Versandeinheit == palPos.Versandeinheit &&
                        b.Belegjahr == palPos.Belegjahr &&
                        b.RueckmeldungID == palPos.RueckmeldungID &&
                        b.ReferenzStID == palPos.StID
                    ))
            {
                subPos.ParentPalette = palPos.ParentPalette;
                palPos.SubPositionen.Add(subPos);
                DistributeSubPositionen(subPos, positionen);
            }
        }

        /// <summary>
        /// Top-level positions are those with ReferenzStID null or 0. Example: position StID 5 with
        /// ReferenzStID null goes to the pallet, and position StID 7 with ReferenzStID 5 becomes a
        /// subposition of 5.
        /// </summary>
        private static void DistributePositionen(IEnumerable<PpsPaletteItem> paletten, IEnumerable<PpsPalettePosItem> positionen)
        {
            foreach (var pal in paletten)
            {
                foreach (var palPos in positionen.Where(p =>
                            p.Versandeinheit == pal.Versandeinheit &&
                            p.Belegjahr == pal.Belegjahr &&
                            p.RueckmeldungID == pal.RueckmeldungID &&
                            (p.ReferenzStID ?? 0) == 0
                    ))
                {
                    palPos.ParentPalette = pal;
                    pal.Positionen.Add(palPos);
                    DistributeSubPositionen(palPos, positionen);
                }
            }
        }

        /// <summary>
        /// The readuncommitted hint reads without waiting for locks and can return rows of
        /// transactions not yet committed.
        /// </summary>
        private static IEnumerable<PpsPaletteLadungstraegerItem> GetLadungstraeger(Mandant man, int rueckmeldungId)
        {
            string sql = @"select * from abaPpsPalettenLadungstraeger with (readuncommitted) where Mandant=@Mandant and RueckmeldungID=@RueckmeldungID";
            return man.MainDevice.Query<PpsPaletteLadungstraegerItem>(sql, new
            {
                Mandant = man.Id,
                RueckmeldungID = rueckmeldungId
            });

        }

        /// <summary>
        /// All position rows of the feedback come back flat; parent and child structure is built
        /// later from ReferenzStID.
        /// </summary>
        private static IEnumerable<PpsPalettePosItem> GetPositionen(Mandant man, int rueckmeldungID)
        {
            string sql = @"select * from abaPpsPalettenPos with (readuncommitted) where Mandant=@Mandant and RueckmeldungID=@RueckmeldungID";
            return man.MainDevice.Query<PpsPalettePosItem>(sql, new
            {
                Mandant = man.Id,
                RueckmeldungID = rueckmeldungID
            });
        }

        /// <summary>
        /// Charges of every position of the feedback are read in one query and split by
        /// DistributeChargen.
        /// </summary>
        private static IEnumerable<PpsPalettePosChargenItem> GetChargen(Mandant man, int rueckmeldungID)
        {
            string sql = @"select * from abaPpsPalettenPosChargen with (readuncommitted) where Mandant=@Mandant and RueckmeldungID=@RueckmeldungID";
            return man.MainDevice.Query<PpsPalettePosChargenItem>(sql, new
            {
                Mandant = man.Id,
                RueckmeldungID = rueckmeldungID
            });
        }

        /// <summary>
        /// Serial numbers of every position of the feedback are read in one query and split by
        /// DistributeSeriennummern.
        /// </summary>
        private static IEnumerable<PpsPalettePosSerienNrItem> GetSerienNrn(Mandant man, int rueckmeldungID)
        {
            string sql = @"select * from abaPpsPalettenPosSerienNr with (readuncommitted) where Mandant = @Mandant and RueckmeldungID=@RueckmeldungID";
            return man.MainDevice.Query<PpsPalettePosSerienNrItem>(sql, new
            {
                Mandant = man.Id,
                RueckmeldungID = rueckmeldungID
            });
        }

        private static IEnumerable<PpsPaletteItem> Get(Mandant man, int rueckmeldungID)
        {
            string sql = @"select * from abaPpsPaletten with (readuncommitted) where Mandant=@Mandant and RueckmeldungID=@RueckmeldungID";
            var paletten = man.MainDevice.Query<PpsPaletteItem>(sql, new { Mandant = man.Id, RueckmeldungID = rueckmeldungID });
            // Each pallet read from the table is marked EntityStatus.Loaded.
            foreach (var pal in paletten) pal.EntityStatus = EntityStatus.Loaded;

            // Each child table is read in its own query, all with the same Mandant and
            // RueckmeldungID filter.
            var lts = GetLadungstraeger(man, rueckmeldungID);
            var pos = GetPositionen(man, rueckmeldungID);
            var chargen = GetChargen(man, rueckmeldungID);
            var serien = GetSerienNrn(man, rueckmeldungID);

            // Positions get their charges and serial numbers first, then positions are hung into
            // pallets and subpositions, and load carriers go to the pallets last.
            DistributeChargen(pos, chargen);
            DistributeSeriennummern(pos, serien);
            DistributePositionen(paletten, pos);
            DistributeLadungdstrager(paletten, lts);

            return paletten;
        }



        /// <summary>
        /// Only inserts are issued here; rows already stored for this feedback are not removed by
        /// this method, which Delete does.
        /// </summary>
        public static void Insert(Mandant man, Rueckmeldung rueckmeldung)
        {
            var paletten = GetPaletten(man, rueckmeldung);
            bool isInsideTransaction = false;
            try
            {
                man.MainDevice.GenericConnection.BeginTransaction();
                // The flag is set only after BeginTransaction succeeds, so a failed begin does not
                // lead to a rollback in finally.
                isInsideTransaction = true;

                // The feedback handle is handed to the container under the column name
                // RueckmeldungID, and the same name is passed as field list to each insert
                // statement.
                Dictionary<string, object> incrementalKeys =
                    new Dictionary<string, object>() { { "RueckmeldungID", rueckmeldung.RueckmeldungsHandle } };

                string incrementalKeysFields = "RueckmeldungID";

                var container = PalettenParametersContainer.FromPaletten(paletten, incrementalKeys);

                var queries = new List<CommandDefinition>();
                // A statement is added only for tables with rows; with an empty collection the
                // transaction is begun and committed without any statement.
                if (container.Paletten.Count > 0)
                    queries.Add(new CommandDefinition(
                        SqlBuilder.GetSqlInsertString<PaletteItem>
                        (man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                        "abaPpsPaletten", incrementalKeysFields,
                        "Timestamp"),
                        container.Paletten, man.MainDevice.RealTransaction(), flags: CommandFlags.NoCache));
                // Unlike the other tables, load carriers pass Versandeinheit, BelegJahr,
                // AnzahlFaktor and Berechnungsart in addition to RueckmeldungID, and
                // Aktiv,Timestamp as the last argument.
                if (container.PalettenLadungstraeger.Count > 0)
                    queries.Add(new CommandDefinition(
                        SqlBuilder.GetSqlInsertString<LadungstraegerItem>
                        (man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                        "abaPpsPalettenLadungstraeger", incrementalKeysFields
                        + ",Versandeinheit,BelegJahr,AnzahlFaktor,Berechnungsart",
                        "Aktiv,Timestamp"),
                        container.PalettenLadungstraeger, man.MainDevice.RealTransaction(), flags: CommandFlags.NoCache));
                if (container.PalPositionen.Count > 0)
                    queries.Add(new CommandDefinition(
                        SqlBuilder.GetSqlInsertString<PalettePosItem>
                        (man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                        "abaPpsPalettenPos", incrementalKeysFields,
                        "Timestamp"),
                        container.PalPositionen, man.MainDevice.RealTransaction(), flags: CommandFlags.NoCache));
                // Charges are described by the base type PalettePosChargeItemBase, and
                // AnzeigeIndex is passed with Timestamp as the last argument.
                if (container.PalPositionenChargen.Count > 0)
                    queries.Add(new CommandDefinition(
                        SqlBuilder.GetSqlInsertString<PalettePosChargeItemBase>
                        (man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                        "abaPpsPalettenPosChargen", incrementalKeysFields,
                         "AnzeigeIndex,Timestamp"),
                        container.PalPositionenChargen, man.MainDevice.RealTransaction(), flags: CommandFlags.NoCache));
                if (container.PalPositionenSerien.Count > 0)
                    queries.Add(new CommandDefinition(
                        SqlBuilder.GetSqlInsertString<PalettePosSerienNummerItem>
                        (man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(),
                        "abaPpsPalettenPosSerienNr", incrementalKeysFields,
                        "Timestamp"),
                        container.PalPositionenSerien, man.MainDevice.RealTransaction(), flags: CommandFlags.NoCache));


                // Statements run in the order pallets, load carriers, positions, charges, serial
                // numbers, each with the transaction set in its CommandDefinition; an exception
                // stops the remaining ones.
                queries.ForEach(b => man.MainDevice.RealConnection().Execute(b));

                if (isInsideTransaction)
                    man.MainDevice.GenericConnection.CommitTransaction();

                // Clearing the flag after commit keeps finally from rolling back a committed
                // transaction.
                isInsideTransaction = false;
            }
            catch
            {
                // The exception is rethrown unchanged; the rollback happens in finally.
                throw;
            }
            finally
            {
                if (isInsideTransaction)
                {
                    man.MainDevice.GenericConnection.RollbackTransaction();
                }
            }
        }

        /// <summary>
        /// The five deletes go to the database as one batch with no transaction opened here, and
        /// the cached collection in GarritixProperties is left unchanged.
        /// </summary>
        public static void Delete(Mandant man, int rueckmeldungId)
        {
            string sql = @"delete from abaPpsPaletten where Mandant=@manId and RueckmeldungID=@rueckmeldungId;";
            sql += " delete from abaPpsPalettenLadungstraeger where Mandant=@manId and RueckmeldungID=@rueckmeldungId;";
            sql += " delete from abaPpsPalettenPos where Mandant=@manId and RueckmeldungID=@rueckmeldungId;";
            sql += " delete from abaPpsPalettenPosChargen where Mandant=@manId and RueckmeldungID=@rueckmeldungId;";
            sql += " delete from abaPpsPalettenPosSerienNr where Mandant=@manId and RueckmeldungID=@rueckmeldungId;";
            man.MainDevice.Execute(sql, new
            {
                manId = man.Id,
                rueckmeldungId
            });
        }

        /// <summary>
        /// Returns USER_BatchId of feedbacks on production document faBelId that hold a pallet with
        /// the given unit and year, newest RueckmeldungID first, with null ids left out; a feedback
        /// with several matching pallet rows yields its id once per row.
        /// </summary>
        public static List<int> GetBatchIds(Mandant man, int faBelId, long versandeinheit, short belegjahr)
        {

            StringBuilder sqlbldr = new StringBuilder();

            sqlbldr.Append(@"select ru.USER_BatchId from ELBELORPpsRueckmeldungen r With (readuncommitted)");
            sqlbldr.Append(" inner Join abaPpsRueckmeldungenUserFields ru with (readuncommitted)");
            sqlbldr.Append(@"    on r.Mandant = ru.Mandant");
            sqlbldr.Append(@"    and r.RueckmeldungID = ru.RueckmeldungID");
            sqlbldr.Append(@" inner Join abaPpsPaletten p with (readuncommitted)");
            sqlbldr.Append(@"    on p.Mandant = ru.Mandant");
            sqlbldr.Append(@"    and p.RueckmeldungID = ru.RueckmeldungID");
            sqlbldr.Append(@" where p.Mandant = @manId and r.BelID = @faBelId and p.Versandeinheit = @Versandeinheit And p.Belegjahr = @belegjahr And Not ru.USER_BatchId Is null");
            sqlbldr.Append(" order by r.RueckmeldungID desc");

            return man.MainDevice.Query<int>(sqlbldr.ToString
                (), new
                {
                    manId = man.Id,
                    faBelId,
                    Versandeinheit = versandeinheit,
                    belegjahr
                }).ToList();
        }

        /// <summary>
        /// Only feedbacks with BatchID 0 are joined; article and storage place are left joins, so a
        /// missing article or place gives null in those columns.
        /// </summary>
        public static IEnumerable<VersandeinheitRueckmeldungenItem> GetRueckmeldungen(Mandant man, long versandeinheit, short belegjahr)
        {
            // For Typ 6 the quantity column is taken from MengeGut, for every other Typ from
            // Menge.
            var sql = @"SELECT
         abaPpsPaletten.Versandeinheit
       , abaPpsPaletten.Belegjahr
       , abaPpsPaletten.RueckmeldungID
       , ELBELORPpsRueckmeldungen.BelID AS FaBelId
       , ELBELORPpsRueckmeldungen.Typ
       , ELBELORPpsRueckmeldungen.Artikelnummer
       , ELBELORPpsRueckmeldungen.AuspraegungID
       , CASE WHEN ELBELORPpsRueckmeldungen.Typ = 6 THEN ELBELORPpsRueckmeldungen.MengeGut ELSE ELBELORPpsRueckmeldungen.Menge END AS Menge
       , ELBELORPpsRueckmeldungen.PlatzID
       , ELBELORPpsRueckmeldungen.Status
       , ELBELORPpsRueckmeldungen.Meldung
       , ELBELORPpsRueckmeldungen.Text
       , ELBELORPpsRueckmeldungen.DatumErstellt
       , ELBELORPpsRueckmeldungen.Timestamp 
       , ELBELORArtikel.Matchcode AS ArtikelMatchcode
       , ELBELORArtikel.Lagermengeneinheit
       , ELBELORArtikel.DezimalstellenLager 
       , lp.Kurzbezeichnung AS Lagerplatz 
 FROM abaPpsPaletten WITH(ReadUncommitted)   
          INNER JOIN ELBELORPpsRueckmeldungen WITH(ReadUncommitted)   
            ON ELBELORPpsRueckmeldungen.Mandant = abaPpsPaletten.Mandant 
 AND ELBELORPpsRueckmeldungen.RueckmeldungID = abaPpsPaletten.RueckmeldungID 
 AND ELBELORPpsRueckmeldungen.BatchID = 0 
  LEFT JOIN ELBELORArtikel WITH(ReadUncommitted) 
            ON ELBELORArtikel.Mandant = ELBELORPpsRueckmeldungen.Mandant 
 AND ELBELORArtikel.Artikelnummer = ELBELORPpsRueckmeldungen.Artikelnummer 
  LEFT JOIN ELBELORLagerplaetze AS lp WITH(ReadUncommitted) 
            ON lp.Mandant = ELBELORPpsRueckmeldungen.Mandant 
        AND lp.PlatzID = ELBELORPpsRueckmeldungen.PlatzID";

            // The filter on Mandant, unit and year is appended after the joins and applies to the
            // pallet table.
            string where = @" WHERE abaPpsPaletten.Mandant = @Mandant AND abaPpsPaletten.Versandeinheit = @Versandeinheit AND abaPpsPaletten.Belegjahr = @Belegjahr";

            sql += where;

            return man.MainDevice.Query<VersandeinheitRueckmeldungenItem>(
                sql, new { Mandant = man.Id, Versandeinheit = versandeinheit, belegjahr });
        }

       
        #endregion
    }
}
