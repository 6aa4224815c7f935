/*
 * Maintains per-line-item capture sessions that assign a document line item's costs to batches,
 * and on document save turns them into batch cost rows. A session id is stored in the line item's
 * GARRITIX properties; PrepareBelegPositionErfassungSitzung creates or refreshes the session
 * header and, while nothing is booked yet, pulls in already stored batch costs through
 * ReadChargenkosten and Merge. SaveBelegZuordnungChargen then removes the costs of deleted and
 * current article positions, writes new cost rows for assignments with a nonzero new amount, and
 * flags every touched batch. Batches are carried between these steps as "article:variant:batch"
 * keys built by MakeChargeKey and split by GetArtikelUndChargeFromKey.
 */
using belnetor.Chargenkosten.Entities;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Extensions;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using Renlarex.Core.Data;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung
{
    /// <summary>
    /// Static helper for the capture sessions that book document line item costs onto batches. The
    /// session id lives in the line item's GARRITIX properties, and the session rows are keyed by that
    /// id.
    /// </summary>
    public static class BelegZuordnungChargeHelper
    {
        #region Erfassungsaufzeichung

        public static int CreateErfassungsId(Mandant man)
        {
            // The new session id is drawn from the device's GetTan counter for the session table,
            // scoped to the client id, so each call yields a fresh number that later becomes the
            // Sitzung key of the session rows.
            return man.MainDevice.GetTan("abaTmpZusatzkostenBelegZrdngChargenSitzungen", man.Id);
        }

        public static int GetBelegPositionErfassungsId(BelegPosition position)
        {
            // Zero is the "no session yet" value that every caller checks; it is returned when the
            // parameter is absent.
            var erfassungsId = 0;
            // This getter has a side effect: a position without a property bag gets an empty one,
            // so later reads and writes on GARRITIXProperties never see null.
            if (position.GARRITIXProperties == null) position.GARRITIXProperties = new ParameterBag();
            if (position.GARRITIXProperties.ExistParameter("belnetorZusatzkostenBelegPositionErfassungsIdBelegZuCharge"))
                erfassungsId = position.GARRITIXProperties.IntegerValues["belnetorZusatzkostenBelegPositionErfassungsIdBelegZuCharge"];

            return erfassungsId;
        }

        public static void SetBelegPositionErfassungsId(Mandant man, BelegPosition pos)
        {
            // Idempotent: a position that already carries a nonzero id keeps it, and only a
            // position without one gets a new id from CreateErfassungsId.
            var erfassungsId = GetBelegPositionErfassungsId(pos);
            if (erfassungsId != 0) return;

            erfassungsId = BelegZuordnungChargeHelper.CreateErfassungsId(man);
            BelegZuordnungChargeHelper.SetBelegPositionErfassungsId(pos, erfassungsId);
        }

        public static void SetBelegPositionErfassungsId(BelegPosition pos, int erfassungsId)
        {
            // Ensures the bag exists before writing, since this overload can be called directly
            // with an id from elsewhere; the value overwrites any id already stored under the key.
            if (pos.GARRITIXProperties == null) pos.GARRITIXProperties = new ParameterBag();
            pos.GARRITIXProperties.IntegerValues["belnetorZusatzkostenBelegPositionErfassungsIdBelegZuCharge"] = erfassungsId;
        }

        public static void PrepareBelegPositionErfassungSitzung(Mandant man, BelegPosition pos)
        {
            try
            {
                // Makes sure the position has a session id first, so the header lookup and upsert
                // below always work with a nonzero Sitzung.
                var erfassungsId = GetBelegPositionErfassungsId(pos);
                if (erfassungsId == 0)
                {
                    SetBelegPositionErfassungsId(man, pos);
                    erfassungsId = GetBelegPositionErfassungsId(pos);
                }

                var sitzungItem = BelegZuordnungChargeSitzungData.GetItem(man, erfassungsId);
                var now = DateTime.Now;
                // A header is built only when none exists for this id; an existing header keeps
                // its Bezeichnung, Datum, user and home currency data and only has its position
                // fields refreshed below.
                if (sitzungItem == null)
                {
                    var ew = man.WaehrungsManager.GetEigenwaehrung();
                    // With a missing parent or document type the null parts concatenate as empty
                    // text, so the label can start with a space; the result is cut to 50
                    // characters, e.g. a 63-character label keeps only its first 50.
                    var bezeichnung = pos.Parent?.Belegart?.Bezeichnung + " " + pos.Parent?.BelegnummerFormatiert + " Pos." + pos.Positionsnummer + ": " + pos.Artikelnummer;
                    if (bezeichnung.Length > 50) bezeichnung = bezeichnung.Substring(0, 50);
                    sitzungItem = new BelegZuordnungChargeSitzungItem()
                    {
                        Mandant = man.Id,
                        Sitzung = erfassungsId,
                        Bezeichnung = bezeichnung,
                        Datum = now,
                        Benutzer = man.Benutzer.Name,
                        EwNks = ew.Nachkommastellen,
                        EwWkz = ew.Wkz,
                    };
                }

                // The quantity is shown with up to four decimals and no trailing zeros, e.g.
                // position 3, article A100, 12.5 kg gives "Pos.3: A100 (12.5 kg)"; the text is
                // also capped at 50 characters.
                var positionstext = string.Format("Pos.{0}: {1} ({2:0.####} {3})", pos.Positionsnummer, pos.Artikelnummer, pos.Menge, pos.Mengeneinheit);
                if (positionstext.Length > 50) positionstext = positionstext.Substring(0, 50);

                sitzungItem.Erfassungsart = pos.Erfassungsart;
                // The handles are refreshed on every call, which lets a session created before the
                // document had handles pick them up later; ReadChargenkosten skips lookups while
                // either is zero.
                sitzungItem.BelId = pos.GetBelegHandleOrHandleNew();
                sitzungItem.BelPosId = pos.GetHandleOrHandleNew();
                // The document uid is cleared each time, while the line item uid is taken from the
                // position key below.
                sitzungItem.BelegUid = null;
                var belegPosUid = BasicFunctions.GetBelegPositionKey(pos);
                if (string.IsNullOrWhiteSpace(belegPosUid))
                {
                    var pos1 = new ZusatzkostenPositionsInfo(pos);
                    belegPosUid = BasicFunctions.GetBelegPositionKey(pos);
                }
                sitzungItem.BelegPosUid = belegPosUid;

                sitzungItem.Positionstext = positionstext;
                sitzungItem.Artikelnummer = pos.Artikelnummer;
                sitzungItem.AuspraegungId = pos.AuspraegungsHandle;
                sitzungItem.VariantenText = pos.AuspraegungText;
                sitzungItem.Matchcode = pos.Matchcode;
                sitzungItem.Bezeichnung1 = pos.Bezeichnung1;
                sitzungItem.Bezeichnung2 = pos.Bezeichnung2;
                sitzungItem.GesamtpreisEw = pos.GesamtpreisInternEW;
                sitzungItem.DatumGeaendert = now;

                // The cost type is looked up by the position's article number for the
                // document-to-batch-cost assignment kind; when none is found the header keeps
                // whatever cost type it had.
                var kostenart = ZusatzkostenArtItemData.GetKostenartByArtikelnummer(man, sitzungItem.Artikelnummer, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuChargenkosten);
                if (kostenart != null)
                {
                    sitzungItem.Kostenart = kostenart.Kostenart;
                    sitzungItem.KostenartBezeichnung = kostenart.Bezeichnung;
                }

                // The header is written before any session items are read, so it exists for
                // ReadChargenkosten and for later saves.
                BelegZuordnungChargeSitzungData.Upsert(man, sitzungItem);

                var itemsSitzung = BelegZuordnungChargeData.GetSitzungItems(man, sitzungItem.Sitzung);
                // Once any session item has a nonzero booked amount, stored batch costs are not
                // read again, so the session items are not reconciled with the database costs on
                // later calls.
                if (itemsSitzung.Any(p => p.BetragGebucht.GetValueOrDefault() != 0)) return;

                ReadChargenkosten(man, sitzungItem);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public static void ResetSitzungErfassungChargen(Mandant man, int erfassungsId)
        {
            // Zero means the position has no session, so there is nothing to reset; any other id
            // has its batch assignments deleted and then rebuilt from the stored costs.
            if (erfassungsId == 0) throw new ArgumentNullException(nameof(erfassungsId));
            try
            {
                BelegZuordnungChargeData.DeleteBelegZuordnungChargen(man, erfassungsId);
                // The header is read again after the delete so ReadChargenkosten can use its
                // document and position handles; an id without a header makes ReadChargenkosten
                // throw ArgumentNullException.
                var sitzungItem = BelegZuordnungChargeSitzungData.GetItem(man, erfassungsId);
                ReadChargenkosten(man, sitzungItem);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Adds the batches matching the filter to the session, with the given cost type when one is
        /// set. Merge reconciles the query result into the session list, and the merged list is saved.
        /// </summary>
        public static void InsertBelegZuordnungChargen(Mandant man, int erfassungsId, string artikelnummer, int? auspraegungId, string chargeVon, string chargeBis, DateTime? verfallsdatumVon, DateTime? verfallsdatumBis, bool? chargeAktiv, string kostenart)
        {
            var itemsSitzung = BelegZuordnungChargeData.GetSitzungItems(man, erfassungsId).ToList();
            var itemsAbfrage = BelegZuordnungChargeData.GetSelectedChargen(man, erfassungsId, artikelnummer, auspraegungId, chargeVon, chargeBis, verfallsdatumVon, verfallsdatumBis, chargeAktiv).ToList();
            // A non-empty cost type overrides the cost type of every queried batch before merging;
            // null or empty keeps the query's values.
            if (!string.IsNullOrEmpty(kostenart)) itemsAbfrage.ForEach(p => p.Kostenart = kostenart);
            BelegZuordnungChargeItem.Merge(itemsSitzung, itemsAbfrage);
            BelegZuordnungChargeData.Save(man, itemsSitzung);
        }

        #endregion

        #region Chargenkosten ermitteln

        public static void ReadChargenkosten(Mandant man, BelegZuordnungChargeSitzungItem sitzungItem)
        {
            // A null header or zero session id is a caller error and throws, while missing
            // document handles are a normal case and just return without changes.
            if (sitzungItem == null) throw new ArgumentNullException(nameof(sitzungItem));
            if (sitzungItem.Sitzung == 0) throw new ArgumentException(Resources.ErrSitzungIstLeer, nameof(sitzungItem));
            if (sitzungItem.BelId == 0 || sitzungItem.BelPosId == 0) return;

            try
            {
                // Chargenkosten nachschlagen
                var kostenList = BelegZuordnungChargeData.GetBelegZuordnungChargenkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuChargenkosten, sitzungItem.Erfassungsart, sitzungItem.BelId, sitzungItem.BelPosId);
                if (!kostenList.Any()) return;

                // neue Items anlegen und übergeben
                var belegZuordnungList = new List<BelegZuordnungChargeItem>();
                // Each stored cost row becomes one session item whose booked and new amounts both
                // start at the stored amount, so an unchanged item saves back the same amount.
                kostenList.ForEach(ck =>
                {
                    var belegZuordnung = CreateBelegZuordnungChargeItem(man, sitzungItem, ck);
                    belegZuordnungList.Add(belegZuordnung);
                });

                // vorhandene Items in der Sitzung mit den ermittelten Kosten abstimmen
                var itemsSitzung = BelegZuordnungChargeData.GetSitzungItems(man, sitzungItem.Sitzung).ToList();
                // Merge reconciles the items rebuilt from the database into the session list read
                // just before it, and that session list is what gets saved.
                BelegZuordnungChargeItem.Merge(itemsSitzung, belegZuordnungList);

                // Items in DB schreiben
                BelegZuordnungChargeData.Save(man, itemsSitzung);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #region Beleg speichern

        /// <summary>
        /// Only article positions are checked, and the search stops at the first position whose
        /// session has stored items; a document without any returns false.
        /// </summary>
        internal static bool HatBelegBelegZuordnungChargen(Mandant man, Beleg beleg)
        {
            foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
            {

                if (HatPositionBelegZuordnungChargen(man, pos)) return true;
            }
            return false;
        }
        internal static bool HatPositionBelegZuordnungChargen(Mandant man, BelegPosition pos)
        {
            // A position with no session id never counts as having assignments, even if batch
            // costs exist for it in the database.
            var erfassungsId = GetBelegPositionErfassungsId(pos);
            if (erfassungsId != 0)
            {
                if (BelegZuordnungChargeData.HatSitzungItems(man, erfassungsId)) return true;
            }

            return false;
        }

        /// <summary>
        /// Speichert Chargenkostenzuordnung in den Beleg
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <param name="saveMode"></param>
        /// <param name="lockBeleg"></param>
        /// <param name="useOwnTransaction"></param>
        /// <param name="errors"></param>
        /// <returns>War erfolgreich oder nicht</returns>
        public static bool SaveBelegZuordnungChargen(Mandant man, Beleg beleg, ZkEnum.SaveMode saveMode, bool lockBeleg, bool useOwnTransaction, ApplicationStateInfo errors)
        {
            var isTransaction = false;
            // A null error collector is replaced by a local one so the error check and
            // AppendException below always have a target, though the caller then cannot see those
            // errors.
            if (errors == null) errors = new ApplicationStateInfo();

            try
            {
                // With useOwnTransaction a pending rollback aborts the save before any write;
                // otherwise all writes join whatever transaction the caller holds.
                if (useOwnTransaction)
                {
                    if (man.MainDevice.GenericConnection.PendingRollback) throw new OfficeLineException(25020, "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");
                    man.MainDevice.GenericConnection.BeginTransaction();
                    isTransaction = true;
                }

                // Collects the keys of every batch whose costs are removed or written, so each one
                // is flagged exactly once at the end by ChargenBehandeln.
                IList<string> chargenAffected = new List<string>();
                // Chargenkostenzordnungen übertragen
                foreach (var pos in beleg.PositionenDeleted.Where(p => p.Positionstyp == Positionstyp.Artikel))
                {
                    DeleteBelegZuordnungChargen(man, pos, chargenAffected);
                }

                foreach (var pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                {
                    var erfassungsId = GetBelegPositionErfassungsId(pos);
                    // Positions without a session id are skipped, so their stored batch costs stay
                    // untouched.
                    if (erfassungsId == 0)
                    {
                        continue;
                    }

                    // Daten aufnehmen
                    var sitzungItem = BelegZuordnungChargeSitzungData.GetItem(man, erfassungsId);
                    // A header still lacking document or position handles is refreshed through
                    // PrepareBelegPositionErfassungSitzung, which fills the handles from the
                    // position and, when nothing is booked yet, merges stored costs into the
                    // session.
                    if (sitzungItem != null && (sitzungItem.BelId == 0 || sitzungItem.BelPosId == 0))
                    {
                        PrepareBelegPositionErfassungSitzung(man, pos);
                    }

                    // alle erstmal löschen (außer aktive Zuordnungssitzung)
                    var kostenList = BelegZuordnungChargeData.GetBelegZuordnungChargenkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuChargenkosten, beleg.Erfassungsart, beleg.GetHandleOrHandleNew(), pos.GetHandleOrHandleNew());
                    // Batches holding the old costs are recorded before those costs are deleted,
                    // so batches that lose all their costs are flagged too.
                    var chargeKeys = kostenList.Select(p => MakeChargeKey(p)).Distinct().ToList();
                    chargeKeys.ForEach(c => { if (!chargenAffected.Contains(c)) chargenAffected.Add(c); });
                    // Assignments without content are removed first, then all stored costs of this
                    // position, so the loop below writes the position's costs from scratch.
                    BelegZuordnungChargeData.DeleteEmptyBelegZuordnungChargen(man, erfassungsId);
                    BelegZuordnungChargeData.DeleteBelegZuordnungChargenkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuChargenkosten, pos.Erfassungsart, pos.GetBelegHandleOrHandleNew(), pos.GetHandleOrHandleNew());

                    // Items lesen
                    var itemsSitzung = BelegZuordnungChargeData.GetSitzungItems(man, erfassungsId).ToList();

                    // Items ohne mengenmäßige Zuordnung rauswerfen
                    if (itemsSitzung.Any(p => p.BetragNeu.GetValueOrDefault() == 0))
                    {
                        // Items with a null or zero new amount are dropped only from the in-memory
                        // list; they get no cost row and their booked amount is not updated.
                        var zuRaus = itemsSitzung.Where(p => p.BetragNeu.GetValueOrDefault() == 0).ToList();
                        zuRaus.ForEach(z => { itemsSitzung.Remove(z); });
                    }

                    // Chargenkosten UPSERTEN
                    if (itemsSitzung.Any())
                    {
                        var zkSitzung = BelegZuordnungChargeSitzungData.GetItem(man, erfassungsId);
                        var zkRefQuelle = new ZusatzkostenReferenz();
                        // The reference data of the source document position is filled once per
                        // position and shared by all cost rows created for it.
                        BelegReferenzenHelper.FillZusatzkostenReferenz(man, zkRefQuelle, pos);

                        foreach (var add in itemsSitzung)
                        {
                            if (add.BetragNeu == 0) continue;

                            // The cost row is saved before the item's booked amount is set to its
                            // new amount, so both end up in the same transaction when one is used.
                            var kostenItem = CreateChargenkostenItem(zkSitzung, add, zkRefQuelle);
                            ChargenKostenDataItemData.Save(man, kostenItem);

                            add.BetragGebucht = add.BetragNeu;
                            BelegZuordnungChargeData.Save(man, add);

                            // The key is built from the new cost row, so a batch that gets costs
                            // for the first time is flagged as well.
                            var chargeKey = MakeChargeKey(kostenItem);
                            if (!chargenAffected.Contains(chargeKey)) chargenAffected.Add(chargeKey);
                        }
                    }
                }

                if (chargenAffected.Any())
                {
                    ChargenBehandeln(man, chargenAffected);
                }

                // Any error already in the collector, including ones present before this call,
                // makes the method return false; isTransaction is still true then, so the finally
                // block rolls back.
                if (errors.NumberOfErrors > 0) return false;

                // The commit checks for a pending rollback again; clearing isTransaction
                // afterwards stops the finally block from rolling back a committed transaction.
                if (useOwnTransaction && isTransaction)
                {
                    if (man.MainDevice.GenericConnection.PendingRollback) throw new OfficeLineException(25020, "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");
                    man.MainDevice.GenericConnection.CommitTransaction();
                    isTransaction = false;


                }

                return true;
            }
            catch (Exception ex)
            {
                // Exceptions are not rethrown: they are logged, added to the collector and
                // reported as false, and the finally block rolls back any transaction this method
                // started.
                TraceLog.LogException(ex);
                errors.AppendException(ex);
                return false;
            }
            finally
            {
                // Runs on every exit path and rolls back only when this method began the
                // transaction and did not commit it.
                if (useOwnTransaction && isTransaction) man.MainDevice.GenericConnection.RollbackTransaction();
            }
        }

        // orphaned chargenkosten löschen
        internal static void DeleteBelegZuordnungChargen(Mandant man, BelegPosition pos, IList<string> chargenAffected)
        {
            try
            {
                // The lookup and the delete use the same kind, capture type and handles, so
                // exactly the rows whose batches were recorded are removed; a position without
                // stored costs returns before any delete.
                var kostenList = BelegZuordnungChargeData.GetBelegZuordnungChargenkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuChargenkosten, pos.Erfassungsart, pos.GetBelegHandleOrHandleNew(), pos.GetHandleOrHandleNew());
                if (!kostenList.Any()) return;

                var chargeKeys = kostenList.Select(p => MakeChargeKey(p)).Distinct().ToList();
                // Keys already in the shared list are not added again, keeping one entry per batch
                // across all positions.
                chargeKeys.ForEach(c => { if (!chargenAffected.Contains(c)) chargenAffected.Add(c); });

                BelegZuordnungChargeData.DeleteBelegZuordnungChargenkosten(man, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuChargenkosten, pos.Erfassungsart, pos.GetBelegHandleOrHandleNew(), pos.GetHandleOrHandleNew());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        internal static void ChargenBehandeln(Mandant man, IList<string> chargenAffected)
        {
            try
            {
                if (!chargenAffected.Any()) return;

                foreach (var chargeKey in chargenAffected)
                {
                    // Each key is split back into article number, variant id and batch, the same
                    // parts MakeChargeKey joined.
                    GetArtikelUndChargeFromKey(chargeKey, out var artikelnummer, out var auspraegungId, out var charge);
                    var item = ChargeData.GetCharge(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikelnummer, auspraegungId, charge);
                    if (item != null)
                    {
                        // The batch's user field is set to -1 when the field exists; the batch is
                        // upserted either way inside the device's current transaction, and a batch
                        // that no longer exists is skipped.
                        if (item.UserDefinedFields.Contains("USER_IstKostenGeaendert")) item.UserDefinedFields["USER_IstKostenGeaendert"].Value = -1; // -1 = true;
                        ChargeData.Upsert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), new[] { item });
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #region Helpers

        public static string MakeChargeKey(ChargenKostenDataItem item)
        {
            // Joins article number, variant id and batch with colons, e.g. article A100, variant
            // 0, batch CH1 gives "A100:0:CH1".
            return string.Format("{0}:{1}:{2}", item.Artikelnummer, (object)item.AuspraegungId, (object)item.Charge);
        }

        public static void GetArtikelUndChargeFromKey(string chargeKey, out string artikelnummer, out int auspraegungId, out string charge)
        {
            var splt = chargeKey.Split(new char[] { ':' });
            // Three parts map directly, e.g. "A100:0:CH1" gives A100, 0 and CH1; a variant part
            // that does not parse as a number yields 0.
            if (splt.Length == 3)
            {
                artikelnummer = splt[0];
                int.TryParse(splt[1], out auspraegungId);
                charge = splt[2];
            }
            else
            {
                // With more than three parts, the article runs up to the first colon, the variant
                // lies between the first and second colon, and everything after the second colon
                // is the batch, e.g. "A100:0:CH:1" gives batch "CH:1".
                var p = chargeKey.IndexOf(':', 0);
                artikelnummer = chargeKey.Substring(0, p);
                var q = chargeKey.IndexOf(':', p + 1);
                var sAp = chargeKey.Substring(p + 1, q - p - 1);
                int.TryParse(sAp, out auspraegungId);
                charge = chargeKey.Substring(q + 1);
            }
        }

        private static BelegZuordnungChargeItem CreateBelegZuordnungChargeItem(Mandant man, BelegZuordnungChargeSitzungItem sitzungItem, ChargenKostenDataItem chargenKosten)
        {
            if (sitzungItem == null) throw new ArgumentNullException(nameof(sitzungItem));
            // Both amounts start at the stored cost amount, and the cost row's text fills
            // Bezeichnung1 and the cost type label until better data is found below.
            var result = new BelegZuordnungChargeItem()
            {
                Mandant = sitzungItem.Mandant,
                ErfassungsId = sitzungItem.Sitzung,
                BetragNks = sitzungItem.EwNks,
                // Sitzung bereits vorbelegen erstmal
                Artikelnummer = chargenKosten.Artikelnummer,
                AuspraegungId = chargenKosten.AuspraegungId,
                Bezeichnung1 = chargenKosten.Bezeichnung,
                Charge = chargenKosten.Charge,
                BetragGebucht = chargenKosten.Betrag,
                BetragNeu = chargenKosten.Betrag,
                Kostenart = chargenKosten.Kostenart,
                KostenartBezeichnung = chargenKosten.Bezeichnung,
            };

            // Daten zum Artikel durch Join gewinnen aus:
            // die zu dem Chargenkostenzuordnung hinterlegte Artikelnummer und
            // die beim Löschen, Ändern, und auch beim Lesen ermittelte ParentArtikelnummer aus dem Beleg oder der Belegsposition
            var dgArtikel = man.MainDevice.Entities.Artikel.GetItem(chargenKosten.Artikelnummer, man.Id);
            // When the article exists, its matchcode and descriptions replace the cost row's text
            // in Bezeichnung1.
            if (dgArtikel != null)
            {
                result.Matchcode = dgArtikel.Matchcode;
                result.Bezeichnung1 = dgArtikel.Bezeichnung1;
                result.Bezeichnung2 = dgArtikel.Bezeichnung2;
            }

            // Variantenbezeichnung ermitteln
            if (chargenKosten.AuspraegungId != 0)
            {
                var itemAnzeigeText = man.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(chargenKosten.AuspraegungId, man.Id);
                if (itemAnzeigeText != null) result.VariantenText = itemAnzeigeText.AuspraegungTextValue;
            }

            // Daten der Charge ergaenzen
            var charge = ChargeData.GetCharge(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, chargenKosten.Artikelnummer, chargenKosten.AuspraegungId, chargenKosten.Charge);
            if (charge != null)
            {
                result.Verfallsdatum = charge.Verfallsdatum;
                result.Langtext = charge.Langtext;
            }

            // Daten zur Kostenart ergänzen
            if (string.IsNullOrEmpty(result.KostenartBezeichnung))
            {
                var kItem = ZusatzkostenArtItemData.Get(man, chargenKosten.Kostenart);
                if (kItem != null) result.KostenartBezeichnung = kItem.Bezeichnung;
            }

            return result;
        }

        private static ChargenKostenDataItem CreateChargenkostenItem(BelegZuordnungChargeSitzungItem sitzungItem, BelegZuordnungChargeItem belegZuordnung, ZusatzkostenReferenz zkRefQuelle)
        {
            if (sitzungItem == null) throw new ArgumentNullException(nameof(sitzungItem));
            if (belegZuordnung == null) throw new ArgumentNullException(nameof(belegZuordnung));
            if (zkRefQuelle == null) throw new ArgumentNullException(nameof(zkRefQuelle));

            // The new cost row is marked as manual and changed, tied to the source position
            // through the reference fields, and points back to the assignment item through
            // ReferenzId.
            var result = new ChargenKostenDataItem()
            {
                Mandant = sitzungItem.Mandant,
                Artikelnummer = belegZuordnung.Artikelnummer,
                AuspraegungId = belegZuordnung.AuspraegungId,
                Charge = belegZuordnung.Charge,
                Kostenart = belegZuordnung.Kostenart,
                Bezeichnung = belegZuordnung.KostenartBezeichnung,
                Zuordnungsart = (short)ZkEnum.ZusatzkostenZuordnungsarten.BelegZuChargenkosten,
                ReferenzTyp = zkRefQuelle.ReferenzTyp,
                ReferenzBelId = zkRefQuelle.ReferenzBelId,
                ReferenzBelPosId = zkRefQuelle.ReferenzBelPosId,
                ReferenzBelegnummer = zkRefQuelle.ReferenzBelegnummer,
                ReferenzText = zkRefQuelle.ReferenzText,
                ReferenzId = belegZuordnung.Id,
                IstManuell = true,
                IstGeaendert = true,
                Datum = sitzungItem.DatumGeaendert,
            };

            // The whole new amount goes to the batch unscaled: amount and total amount both equal
            // BetragNeu with factor 1, e.g. a new amount of 120.50 gives Betrag 120.50 and
            // GesamtBetrag 120.50.
            result.Betrag = belegZuordnung.BetragNeu;
            result.GesamtBetrag = belegZuordnung.BetragNeu;
            result.Faktor = 1;
            result.IstBetragManuell = true;

            return result;
        }

        #endregion
    }
}
