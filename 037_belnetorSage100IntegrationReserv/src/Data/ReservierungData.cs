/*
 * Stores and loads reservation rows of the abaReservierungen table, and reads the storage
 * locations that reservations may use. The SELECT, INSERT, UPDATE and combined upsert statements
 * are built once from a fresh Items.Reservierung by SqlBuilder and kept in static fields, together
 * with the number of user-defined fields, so later calls reuse them. The query methods only append
 * a condition fragment to the cached SELECT. Saving goes through the upsert, and each save or
 * delete also writes a ReservierungProtokoll row when ReservierungsFunctions reports the change
 * log as active. Ending reservations flags them deleted and saves the list, and the list save
 * removes every entry that is flagged deleted or has zero base quantity.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Reservierung.Data
{
    public static class ReservierungData
    {
        /// <summary>
        /// Passed to SqlBuilder as the read-only property list when the INSERT and UPDATE
        /// statements are built; the new key is read back through SCOPE_IDENTITY.
        /// </summary>
        private const string ReadonlyProperties = "ReservierungsID, Timestamp";
        private const string TableName = @"abaReservierungen";
        /// <summary>
        /// Key condition used by the UPDATE, and therefore by the upsert, and by Get; it binds the
        /// item's ReservierungsId.
        /// </summary>
        private const string ItemClause = @"ReservierungsID = @ReservierungsID";
        /// <summary>
        /// Always-true base condition, so callers can append further conditions after " AND "
        /// without checking whether one already exists.
        /// </summary>
        private const string BaseClause = @"1=1";
        /// <summary>
        /// A temporary row is active while it is flagged -1 and its ErstelltDatum plus a minute
        /// count still lies in the future; the minutes come from ELBELORMandanten for the row's
        /// Mandant. Example: created 10:00 with 30 minutes stored, the row is active until 10:30. A
        /// NULL Wert counts as 0 minutes. If the Mandant has no such row, the subquery gives NULL,
        /// the comparison is unknown, and the row matches neither this clause nor the expired one.
        /// </summary>
        private const string TemporaerAktivClause = @"(abaReservierungen.IstTemporaer = -1 AND (DATEADD(minute, (SELECT ISNULL(CAST(ELBELORMandanten.Wert AS int), 0) FROM ELBELORMandanten WHERE ELBELORMandanten.Mandant = abaReservierungen.Mandant AND ELBELORMandanten.Eigenschaft = 250209337), abaReservierungen.ErstelltDatum)) > GetDate())";
        /// <summary>
        /// Counterpart of the active clause with the comparison reversed; in the example it matches
        /// after 10:30. A row whose expiry equals GetDate() exactly matches neither clause.
        /// </summary>
        private const string TemporaerAbgelaufenClause = @"(abaReservierungen.IstTemporaer = -1 AND (DATEADD(minute, (SELECT ISNULL(CAST(ELBELORMandanten.Wert AS int), 0) FROM ELBELORMandanten WHERE ELBELORMandanten.Mandant = abaReservierungen.Mandant AND ELBELORMandanten.Eigenschaft = 250209337), abaReservierungen.ErstelltDatum)) < GetDate())";

        /// <summary>
        /// Cached SELECT ending in the base condition; built on the first query and then shared by
        /// every Mandant for the life of the process.
        /// </summary>
        private static string _selectStatementBase;

        /// <summary>
        /// Cached INSERT followed by SELECT SCOPE_IDENTITY(), so running it as a scalar yields the
        /// new key.
        /// </summary>
        private static string _insertStatementNew;

        private static string _updateStatementNew;

        /// <summary>
        /// Cached update-then-insert batch, composed from the two cached statements by
        /// GetUpsertStatementWithUserfields.
        /// </summary>
        private static string _upsertStatementNew;

        /// <summary>
        /// Number of user-defined fields on a freshly created item, recorded by the first SELECT or
        /// INSERT build; the write methods compare each item against it before writing.
        /// </summary>
        private static int? _userFieldCount;

        /// <summary>
        /// Returns the cached SELECT, with the given condition appended after " AND " when it is
        /// not blank. The first call builds it from a new item for the given Mandant; later calls
        /// do not use man at all.
        /// </summary>
        private static string GetSelectStatementWithUserfields(Mandant man, string clause)
        {
            // Basis Abfrage aus DS holen falls noch nicht vorhanden.
            if (!string.IsNullOrEmpty(_selectStatementBase))
            {
                return string.IsNullOrWhiteSpace(clause) == true ? _selectStatementBase : _selectStatementBase + " AND " + clause;
            }

            // A new item carries the Mandant's user-defined fields, so SqlBuilder can include them
            // in the column list.
            var newItem = new Items.Reservierung(man);
            _selectStatementBase = SqlBuilder.GetSqlSelectString(newItem, TableName, BaseClause, null, false);

            // Only the first build sets the count; a later build for another Mandant leaves it
            // unchanged.
            if (_userFieldCount.HasValue == false)
            {
                _userFieldCount = newItem.UserDefinedFields.Count;
            }

            return string.IsNullOrWhiteSpace(clause) == true ? _selectStatementBase : _selectStatementBase + " AND " + clause;
        }

        /// <summary>
        /// Builds the INSERT once; the appended SCOPE_IDENTITY select makes the batch return the
        /// identity value generated in this scope.
        /// </summary>
        private static string GetInsertStatementWithUserfields(Mandant man)
        {
            if (!string.IsNullOrEmpty(_insertStatementNew))
                return _insertStatementNew;

            var newItemInsert = new Items.Reservierung(man);
            _insertStatementNew = SqlBuilder.GetSqlInsertString(newItemInsert, TableName, null, ReadonlyProperties, false);
            _insertStatementNew += "; SELECT SCOPE_IDENTITY();";

            if (_userFieldCount.HasValue == false)
            {
                _userFieldCount = newItemInsert.UserDefinedFields.Count;
            }

            return _insertStatementNew;
        }

        /// <summary>
        /// Builds the UPDATE keyed on ReservierungsID once. It does not set the user field count;
        /// the upsert gets that from the INSERT build, which it runs first.
        /// </summary>
        private static string GetUpdateStatementWithUserfields(Mandant man)
        {
            if (!string.IsNullOrEmpty(_updateStatementNew))
                return _updateStatementNew;

            var newItemInsert = new Items.Reservierung(man);
            _updateStatementNew = SqlBuilder.GetSqlUpdateString(newItemInsert, TableName, ItemClause, ReadonlyProperties, false);
            return _updateStatementNew;
        }

        /// <summary>
        /// Combines UPDATE and INSERT into one batch. The update runs first, and the insert runs
        /// and returns the new key only when the update touched no row. Example: an item with
        /// ReservierungsId 0 matches no row, so it is inserted; an item whose row exists is updated
        /// and the insert is skipped.
        /// </summary>
        private static string GetUpsertStatementWithUserfields(Mandant man)
        {
            if (!string.IsNullOrEmpty(_upsertStatementNew))
                return _upsertStatementNew;

            // The INSERT is built before the UPDATE, so _userFieldCount is set by the time the
            // batch is first used.
            var insertClause = GetInsertStatementWithUserfields(man);
            var updateClause = GetUpdateStatementWithUserfields(man);

            var stringBuilder = new StringBuilder(updateClause + ";");
            // @@ROWCOUNT is read directly after the UPDATE, because any statement placed between
            // them would reset it.
            stringBuilder.Append(" IF (@@ROWCOUNT = 0) ");
            stringBuilder.Append(" BEGIN " + insertClause + " END");

            _upsertStatementNew = stringBuilder.ToString();
            return _upsertStatementNew;
        }

        /// <summary>
        /// Writes the item as a new row, stores the returned key on it, then logs an insert entry
        /// when the change log is active.
        /// </summary>
        private static void Insert(Mandant man, Items.Reservierung reservierung)
        {
            string insertClause = GetInsertStatementWithUserfields(man);

            // An item with fewer user-defined fields than the template gets them recreated, so
            // every parameter the statement names exists on the item. With a template count of 0
            // nothing is done.
            if (_userFieldCount.GetValueOrDefault() > 0 &&
                _userFieldCount.GetValueOrDefault() > reservierung.UserDefinedFields.Count)
            {
                reservierung.CreateUserDefinedFields(man);
            }

            // A missing or invalid creation date is replaced by the local time, so the
            // temporary-reservation clauses always have a date to add minutes to.
            if (!reservierung.ErstelltDatum.HasValue || !DateTimeHelper.IsValidDate(reservierung.ErstelltDatum.Value))
                reservierung.ErstelltDatum = DateTime.Now;

            reservierung.ReservierungsId = GenericDeviceDapper.ExecuteScalarWithUserFields<int>(man.MainDevice, insertClause, reservierung);

            #region Änderungsprotokoll
            if (ReservierungsFunctions.AenderungsProtokollAktiv(man))
            {
                Items.ReservierungProtokoll reservierungProtokoll = new Items.ReservierungProtokoll(man);
                // The log row is copied after the key is assigned, so it records the new
                // ReservierungsId.
                reservierungProtokoll.CopyFrom(reservierung);
                reservierungProtokoll.AenderungsTyp = "I";

                ReservierungProtokollData.Insert(man, reservierungProtokoll);
            }
            #endregion
        }

        /// <summary>
        /// Writes the item over the row that has its ReservierungsId and logs an update entry; no
        /// key is read back.
        /// </summary>
        private static void Update(Mandant man, Items.Reservierung reservierung)
        {
            string updateClause = GetUpdateStatementWithUserfields(man);

            if (_userFieldCount.GetValueOrDefault() > 0 &&
                _userFieldCount.GetValueOrDefault() > reservierung.UserDefinedFields.Count)
            {
                reservierung.CreateUserDefinedFields(man);
            }

            if (!reservierung.ErstelltDatum.HasValue || !DateTimeHelper.IsValidDate(reservierung.ErstelltDatum.Value))
                reservierung.ErstelltDatum = DateTime.Now;

            // The statement's parameters are read from the item's properties, including the key
            // used in the key condition.
            GenericDeviceDapper.Execute(man.MainDevice, updateClause, reservierung);

            #region Änderungsprotokoll
            if (ReservierungsFunctions.AenderungsProtokollAktiv(man))
            {
                Items.ReservierungProtokoll reservierungProtokoll = new Items.ReservierungProtokoll(man);
                reservierungProtokoll.CopyFrom(reservierung);
                reservierungProtokoll.AenderungsTyp = "U";

                ReservierungProtokollData.Insert(man, reservierungProtokoll);
            }
            #endregion
        }

        /// <summary>
        /// Upserts one item, stores a new key on it when the insert branch ran, and logs the
        /// change.
        /// </summary>
        public static void Save(Mandant man, Items.Reservierung reservierung)
        {
            string upsertClause = GetUpsertStatementWithUserfields(man);

            if (_userFieldCount.GetValueOrDefault() > 0 &&
                _userFieldCount.GetValueOrDefault() > reservierung.UserDefinedFields.Count)
            {
                reservierung.CreateUserDefinedFields(man);
            }

            if (!reservierung.ErstelltDatum.HasValue || !DateTimeHelper.IsValidDate(reservierung.ErstelltDatum.Value))
                reservierung.ErstelltDatum = DateTime.Now;

            // The log type is decided before the write, from whether the item already had a key. A
            // key of 0 or less logs I, and a key above 0 logs U, even if no row with that key
            // existed and the batch inserted.
            var isUpdate = "I";
            if (reservierung.ReservierungsId > 0)
                isUpdate = "U";

            var reservierungsid = GenericDeviceDapper.ExecuteScalarWithUserFields<int>(man.MainDevice, upsertClause, reservierung);
            // Only a positive result replaces the key, so an item keeps its existing id when the
            // batch yields no new identity.
            if (reservierungsid > 0)
                reservierung.ReservierungsId = reservierungsid;

            #region Änderungsprotokoll
            if (ReservierungsFunctions.AenderungsProtokollAktiv(man))
            {
                Items.ReservierungProtokoll reservierungProtokoll = new Items.ReservierungProtokoll(man);
                reservierungProtokoll.CopyFrom(reservierung);
                reservierungProtokoll.AenderungsTyp = isUpdate;

                ReservierungProtokollData.Insert(man, reservierungProtokoll);
            }
            #endregion
        }

        /// <summary>
        /// Saves a whole list in three steps: optionally delete every entry first, then upsert each
        /// entry, then delete all entries flagged deleted or with zero base quantity. Example: with
        /// deleteListEntriesOnly true, each entry's row is deleted and its key reset to 0, so the
        /// following save inserts it as a new row under a new key.
        /// </summary>
        public static void Save(Mandant man, ReservierungenList reservierungen, bool deleteListEntriesOnly)
        {
            #region Liste leeren falls gewünscht
            if (deleteListEntriesOnly)
            {
                foreach (var r in reservierungen)
                {
                    // Each entry is deleted on its own; Delete resets the key to 0, which turns
                    // the later upsert into an insert.
                    Delete(man, new List<Items.Reservierung>() { r });
                }

            }
            #endregion

            #region Insert / Update
            // Each entry gets its own upsert and, when the change log is active, its own log row.
            foreach (Items.Reservierung r in reservierungen)
            {
                Save(man, r);
            }
            #endregion

            #region Entfernte Einträgen löschen
            // Runs after the upsert, so entries flagged deleted are first written, and logged as
            // updates, and then removed. Entries without a key are left out of the DELETE but
            // still get a log entry.
            Delete(man,
                    reservierungen
                        .Where(p => p.IstGeloescht
                                    || p.MengeBasis == Decimal.Zero)
                        .ToList());
            #endregion
        }

        /// <summary>
        /// Plain list save without the initial delete.
        /// </summary>
        public static void Save(Mandant man, ReservierungenList reservierungen)
        {
            Save(man, reservierungen, false);
        }

        /// <summary>
        /// Deletes rows by key and, when the change log is active, writes a D log entry per item. A
        /// null list throws; an empty list does nothing.
        /// </summary>
        public static void Delete(Mandant man, List<Items.Reservierung> reservierungen)
        {
            if (reservierungen == null) throw new ArgumentNullException();
            if (reservierungen.Count == 0) return;

            string clause = @"DELETE FROM abaReservierungen WHERE ReservierungsID IN @reservierungsId";
            // Items that were never stored, with a key of 0 or less, contribute no id.
            var ids = reservierungen
                        .Where(x => x.ReservierungsId > 0)
                        .Select(x => x.ReservierungsId)
                        .ToArray();

            #region Änderungsprotokoll
            // The log entries are copied from the items before the keys are reset, so they still
            // carry the deleted keys. They are inserted only after the DELETE has run.
            List<Items.ReservierungProtokoll> reservierungenProtokoll = new List<ReservierungProtokoll>();
            if (ReservierungsFunctions.AenderungsProtokollAktiv(man))
            {
                reservierungen.ForEach((r) =>
                {
                    Items.ReservierungProtokoll reservierungProtokoll = new Items.ReservierungProtokoll(man);
                    reservierungProtokoll.CopyFrom(r);
                    reservierungProtokoll.AenderungsTyp = "D";
                    reservierungProtokoll.Geloescht = true;
                    reservierungenProtokoll.Add(reservierungProtokoll);
                });
            }
            #endregion

            // The key array is bound to the IN list of the statement.
            GenericDeviceDapper.Execute(man.MainDevice, clause, new { reservierungsId = ids });

            // Resetting the keys marks the items as unsaved, so a later Save inserts them again.
            reservierungen.ForEach(r => r.ReservierungsId = 0);

            #region Änderungsprotokoll
            reservierungenProtokoll.ForEach((r) =>
            {
                ReservierungProtokollData.Insert(man, r);
            });
            #endregion
        }

        /// <summary>
        /// Löschen (BelPos oder Beleg)
        /// </summary>
        /// <param name="man"></param>
        /// <param name="dispoType"></param>
        /// <param name="belId"></param>
        /// <param name="belPosId">Pos-Id oder 0 für alle Positionen</param>
        /// <param name="belPosStId">StID oder 0 für alle Lose</param>
        public static void Delete(Mandant man, DispositionsTyp dispoType, int belId, int belPosId, int belPosStId = 0)
        {
            // Returns when both ids are 0. If only belPosId is set, the condition still requires
            // BelId = 0.
            if (belId == 0 && belPosId == 0) return;

            // BelPosId is part of the condition only when set, so a 0 matches all positions of
            // the document.
            string clause = @"Mandant = @Mandant AND Type = @Type AND BelId = @BelId"; ;
            if (belPosId > 0)
                clause += " AND BelPosId = @BelPosId";
            if (belPosStId > 0)
                clause += " AND BelPosStId = @BelPosStId";

            var param = new
            {
                Mandant = man.Id,
                BelId = belId,
                BelPosId = belPosId,
                BelPosStId = belPosStId,
                Type = (short)dispoType
            };

            // The rows are loaded first and then deleted through the list overload, so the change
            // log gets one D entry per row. The condition has no IstGeloescht filter, so rows
            // already flagged deleted are removed as well.
            var resListToDelete = GetList(man, clause, param);
            Delete(man, resListToDelete);
        }

        /// <summary>
        /// Löscht alle abgelaufenen temporäre Reservierungen im Mandanten
        /// </summary>
        /// <param name="man"></param>
        /// <returns></returns>
        public static int DeleteAbgelaufeneTemporaereReservierungen(Mandant man)
        {
            // Removes the Mandant's expired temporary rows in one statement without loading them,
            // so no change log entries are written; returns the affected row count.
            string clause = @"DELETE FROM abaReservierungen WHERE abaReservierungen.Mandant = @Mandant";
            clause += " AND " + TemporaerAbgelaufenClause;

            var param = new
            {
                Mandant = man.Id
            };

            return GenericDeviceDapper.Execute(man.MainDevice, clause, param);
        }

        /// <summary>
        /// Löscht temporäre reservierung(en) anhand des Erfassungskeys
        /// </summary>
        /// <param name="man"></param>
        /// <param name="erfassungskey"></param>
        /// <returns></returns>
        public static int DeleteTemporaereReservierungen(Mandant man, string erfassungskey)
        {
            // Deletes the Mandant's temporary rows with the given Erfassungskey, whether or not
            // they have expired; no change log entries are written.
            string clause = @"DELETE FROM abaReservierungen WHERE abaReservierungen.Mandant = @Mandant";
            clause += " AND abaReservierungen.IstTemporaer = -1 AND abaReservierungen.Erfassungskey = @Erfassungskey";

            var param = new
            {
                Mandant = man.Id,
                Erfassungskey = erfassungskey
            };

            return GenericDeviceDapper.Execute(man.MainDevice, clause, param);
        }

        /// <summary>
        /// Setzt die Reservierung aufgrund der Vorgangsdaten (Typ und Beleg) außer Wirkung
        /// </summary>
        /// <param name="man"></param>
        /// <param name="dispoType"></param>
        /// <param name="belId"></param>
        /// <returns></returns>
        public static int ReservierungenBeenden(Mandant man, DispositionsTyp dispoType, int belId)
        {
            // Only rows not yet flagged deleted are ended, so a second call for the same document
            // returns 0.
            var clause = @"Mandant = @Mandant AND Type = @Type AND BelId = @BelId AND IstGeloescht = 0";

            var param = new
            {
                Mandant = man.Id,
                BelId = belId,
                Type = (short)dispoType
            };

            var resListToDelete = GetList(man, clause, param);
            // Flagging and then saving makes the list save write each row and then delete it
            // because of the flag. The rows end up removed, and when the change log is active the
            // log shows U and then D for each. The return value is the number of rows found.
            resListToDelete.ForEach(r => r.IstGeloescht = true);
            Save(man, resListToDelete);

            return resListToDelete.Count;
        }

        /// <summary>
        /// Setzt die Reservierung aufgrund der Versandeinheit außer Wirkung
        /// </summary>
        /// <param name="man"></param>
        /// <param name="dispoType"></param>
        /// <param name="versandeinheit"></param>
        /// <param name="belegjahr"></param>
        /// <returns></returns>
        public static int ReservierungenBeenden(Mandant man, DispositionsTyp dispoType, long versandeinheit, short belegjahr, int? stId = null)
        {
            var clause = @"Mandant = @Mandant AND Type = @Type AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr AND IstGeloescht = 0";

            // Without stId, every lot of the shipping unit is ended.
            if (stId.HasValue)
                clause += @" AND StID = @StID";

            var param = new
            {
                Mandant = man.Id,
                Versandeinheit = versandeinheit,
                Belegjahr = belegjahr,
                StID = stId,
                Type = (short)dispoType
            };

            var resListToDelete = GetList(man, clause, param);
            resListToDelete.ForEach(r => r.IstGeloescht = true);
            Save(man, resListToDelete);

            return resListToDelete.Count;
        }

        /// <summary>
        /// Single-row query by key, built on the cached SELECT and the key condition.
        /// </summary>
        public static Items.Reservierung Get(Mandant man, int reservierungsId)
        {
            var clause = GetSelectStatementWithUserfields(man, ItemClause);

            var param = new
            {
                ReservierungsId = reservierungsId
            };

            return GenericDeviceDapper.QueryFirstOrDefault<Items.Reservierung>(man.MainDevice, clause, param);
        }

        /// <summary>
        /// Generic query: the caller supplies a condition fragment and a parameter object whose
        /// property names match its placeholders.
        /// </summary>
        public static ReservierungenList GetList(Mandant man, string clause, object clauseParam)
        {
            var clause2 = GetSelectStatementWithUserfields(man, clause);

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, clauseParam));
            return result;
        }

        /// <summary>
        /// In this overload, 0 means no filter for each id, unlike the nullable overload, where any
        /// given value including 0 is compared. Example: belId 12 with belPosId 0 returns every row
        /// of document 12 that is not flagged deleted.
        /// </summary>
        public static ReservierungenList GetList(Mandant man, DispositionsTyp dispoType, int belId = 0, int belPosId = 0, int belPosStId = 0, int vorPosId = 0)
        {
            string clause = @"Mandant = @Mandant AND Type = @Type AND IstGeloescht = 0";

            if (belPosId > 0)
                clause += @" AND BelPosId = @BelPosId";
            if (belId > 0)
                clause += @" AND BelId = @BelId";
            if (belPosStId > 0)
                clause += @" AND BelPosStId = @BelPosStId";
            if (vorPosId > 0)
                clause += @" AND VorPosId = @VorPosId";

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {
                Mandant = man.Id,
                BelId = belId,
                BelPosId = belPosId,
                BelPosStId = belPosStId,
                VorPosId = vorPosId,
                Type = (short)dispoType
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// Lists temporary rows that are still active or already expired. Without a type, every
        /// type is returned; the Type parameter then holds 0 but is not referenced.
        /// </summary>
        public static ReservierungenList GetListTemporaereReservierungen(Mandant man, DispositionsTyp? dispoType, bool abgelaufeneReservierungen)
        {
            string clause = @" abaReservierungen.Mandant = @Mandant";
            if (dispoType.HasValue)
                clause += @" AND abaReservierungen.Type = @Type";

            if (abgelaufeneReservierungen == true)
                clause += @" AND " + TemporaerAbgelaufenClause;
            else
                clause += @" AND " + TemporaerAktivClause;

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {
                Mandant = man.Id,
                Type = (short)dispoType.GetValueOrDefault()
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// Returns rows bound to a shipping unit (Versandeinheit above 0, NULL counted as 0) that
        /// are not flagged deleted. Id filters apply only when positive; artikel applies whenever
        /// it is not null, so an empty string still filters.
        /// </summary>
        public static ReservierungenList GetVersandeinheitReservierungen(Mandant man, DispositionsTyp? dispoType, int belId = 0,
                                                                    int belPosId = 0, int belPosStId = 0, int vorPosId = 0,
                                                                    string artikel = null, int? auspraegungId = null,
                                                                    int? platzId = null)
        {
            string clause = @"Mandant = @Mandant AND ISNULL(Versandeinheit, 0) > 0 AND IstGeloescht = 0";

            if (dispoType.HasValue)
                clause += @" AND Type = @Type";
            if (belId > 0)
                clause += @" AND BelId = @BelId";
            if (belPosId > 0)
                clause += @" AND BelPosId = @BelPosId";
            if (belPosStId > 0)
                clause += @" AND BelPosStId = @BelPosStId";
            if (vorPosId > 0)
                clause += @" AND VorPosId = @VorPosId";
            if (artikel != null)
                clause += @" AND Artikelnummer = @Artikelnummer";
            if (auspraegungId.HasValue)
                clause += @" AND AuspraegungID = @AuspraegungID";

            // A plain PlatzID comparison: rows with a NULL PlatzID never match, unlike the ISNULL
            // form used by the nullable GetList overload.
            if (platzId.HasValue)
                clause += @" AND PlatzID = @LagerplatzID";

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {
                Mandant = man.Id,
                Type = (short)dispoType.GetValueOrDefault(),
                BelId = belId,
                BelPosId = belPosId,
                BelPosStId = belPosStId,
                VorPosId = vorPosId,
                Artikelnummer = artikel,
                AuspraegungId = auspraegungId,
                LagerplatzId = platzId
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// Rows of one article and characteristic that are not flagged deleted. An empty charge is
        /// treated as no filter, and wirkung is compared with ReservierungWirkung.
        /// </summary>
        public static ReservierungenList GetList(Mandant man, string artikel, int auspraegungId, string charge = null, short? wirkung = null)
        {
            string clause = @"Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND IstGeloescht = 0";

            if (!string.IsNullOrEmpty(charge))
                clause += @" AND Charge = @Charge";

            if (wirkung.HasValue)
                clause += @" AND ReservierungWirkung = @Wirkung";

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {
                Mandant = man.Id,
                Artikelnummer = artikel,
                AuspraegungId = auspraegungId,
                Charge = charge,
                Wirkung = wirkung
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// The most flexible query: every argument that has a value adds a condition, so passing 0
        /// still filters on 0. Deleted rows are included unless istGeloescht is given. Example:
        /// only dispoType and belId 7 gives Mandant, Type and BelId = 7.
        /// </summary>
        public static ReservierungenList GetList(Mandant man,
            DispositionsTyp? dispoType = null, string artikel = null, int? auspraegungId = null, string charge = null,
            long? versandeinheit = null, short? belegjahr = null, int? stId = null, int? platzId = null,
            short? wirkung = null, int? belId = null, int? belPosId = null, int? belPosStId = null, int? vorPosId = null,
            DateTime? ablaufdatumVon = null, DateTime? ablaufdatumBis = null, bool? mitVersandeinheit = null, bool? istGeloescht = null)
        {
            string clause = @"Mandant = @Mandant";
            if (dispoType.HasValue)
                clause += @" AND Type = @Type";
            if (artikel != null)
                clause += @" AND Artikelnummer = @Artikelnummer";
            if (auspraegungId.HasValue)
                clause += @" AND AuspraegungID = @AuspraegungID";
            if (!string.IsNullOrEmpty(charge))
                clause += @" AND Charge = @Charge";
            if (versandeinheit.HasValue)
                clause += @" AND Versandeinheit = @Versandeinheit";
            if (belegjahr.HasValue)
                clause += @" AND Belegjahr = @Belegjahr";
            if (stId.HasValue)
                clause += @" AND StID = @StID";
            // A NULL PlatzID is compared as 0, so platzId 0 finds rows without a location.
            if (platzId.HasValue)
                clause += @" AND ISNULL(PlatzID, 0) = @LagerplatzID";
            if (wirkung.HasValue)
                clause += @" AND ReservierungWirkung = @Wirkung";
            if (belId.HasValue)
                clause += @" AND BelId = @BelId";
            if (belPosId.HasValue)
                clause += @" AND BelPosId = @BelPosId";
            if (belPosStId.HasValue)
                clause += @" AND BelPosStId = @BelPosStId";
            if (vorPosId.HasValue)
                clause += @" AND VorPosId = @VorPosId";
            if (ablaufdatumVon.HasValue)
                clause += " AND Ablaufdatum >= @AblaufdatumVon";
            if (ablaufdatumBis.HasValue)
                clause += " AND Ablaufdatum <= @AblaufdatumBis";

            // true keeps rows that have a shipping unit and false keeps rows without one; NULL
            // counts as none.
            if (mitVersandeinheit.HasValue)
            {
                if (mitVersandeinheit.Value)
                    clause += @" AND ISNULL(Versandeinheit, 0) > 0";
                else
                    clause += @" AND ISNULL(Versandeinheit, 0) = 0";
            }

            if (istGeloescht.HasValue)
                clause += @" AND IstGeloescht = @IstGeloescht";

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {
                Mandant = man.Id,
                Type = (short)dispoType.GetValueOrDefault(),
                Artikelnummer = artikel,
                AuspraegungId = auspraegungId,
                Charge = charge,
                Versandeinheit = versandeinheit,
                Belegjahr = belegjahr,
                StID = stId,
                LagerplatzId = platzId,
                Wirkung = wirkung,
                BelId = belId,
                BelPosId = belPosId,
                BelPosStId = belPosStId,
                VorPosId = vorPosId,
                AblaufdatumVon = ablaufdatumVon,
                AblaufdatumBis = ablaufdatumBis,
                IstGeloescht = istGeloescht
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// Production rows of one shipping unit and year that are linked to a document (BelID above
        /// 0) and not flagged deleted; stId narrows them to one lot.
        /// </summary>
        public static ReservierungenList GetVersandeinheitReservierungenForFertigung(Mandant man, long versandeinheit, short belegjahr, int? stId = null)
        {
            DispositionsTyp dispoType = DispositionsTyp.Fertigung;

            var clause = @"Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr AND Type = @Type AND BelID > 0 AND IstGeloescht = 0";
            if (stId.HasValue)
                clause += @" AND StID = @StID";

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {

                Mandant = man.Id,
                Versandeinheit = versandeinheit,
                Belegjahr = belegjahr,
                StID = stId,
                Type = (short)dispoType
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// Production rows of one production document that carry a shipping unit and are not
        /// flagged deleted, optionally narrowed by article, characteristic and location.
        /// </summary>
        public static ReservierungenList GetVersandeinheitReservierungenForFertigung(Mandant man, int faBelId, string artikel = null, int? auspraegungId = null, int? platzId = null)
        {
            DispositionsTyp dispoType = DispositionsTyp.Fertigung;

            string clause = @"Mandant = @Mandant AND Type = @Type AND BelID = @BelID AND ISNULL(Versandeinheit, 0) > 0 AND IstGeloescht = 0";
            if (artikel != null)
                clause += @" AND Artikelnummer = @Artikelnummer";
            if (auspraegungId.HasValue)
                clause += @" AND AuspraegungID = @AuspraegungID";

            if (platzId.HasValue)
                clause += @" AND PlatzID = @LagerplatzID";

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {
                Mandant = man.Id,
                BelId = faBelId,
                Artikelnummer = artikel,
                AuspraegungId = auspraegungId,
                Type = (short)dispoType,
                LagerplatzId = platzId
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// Like the previous query, but a row qualifies only if abaPaletten holds a unit with the
        /// same Mandant, Versandeinheit and Belegjahr that is marked as in stock (-1).
        /// </summary>
        public static ReservierungenList GetVersandeinheitReservierungenForFertigungMitBestand(Mandant man, int faBelId, string artikel = null, int? auspraegungId = null, int? platzId = null, int? platzIdVersandeinheit = null)
        {
            DispositionsTyp dispoType = DispositionsTyp.Fertigung;

            string clause = @"Mandant = @Mandant AND Type = @Type AND BelID = @BelID AND ISNULL(Versandeinheit, 0) > 0 AND IstGeloescht = 0";
            if (artikel != null)
                clause += @" AND Artikelnummer = @Artikelnummer";
            if (auspraegungId.HasValue)
                clause += @" AND AuspraegungID = @AuspraegungID";

            if (platzId.HasValue)
                clause += @" AND ISNULL(PlatzID, 0) = @LagerplatzID";

            var inBestand = "p.Mandant = abaReservierungen.Mandant AND p.Versandeinheit = abaReservierungen.Versandeinheit AND p.Belegjahr = abaReservierungen.Belegjahr AND p.IstInBestand = -1";

            // Narrows the stock check to the unit's own storage location, NULL counted as 0; this
            // is separate from platzId, which filters the reservation's location.
            if (platzIdVersandeinheit.HasValue)
                inBestand += " AND ISNULL(p.LagerplatzID, 0) = @LagerplatzNVE";

            // The correlated EXISTS reads abaPaletten with READUNCOMMITTED, so stock changes that
            // other transactions have not yet committed count too.
            clause += " AND EXISTS(" +
                      "   SELECT 1 FROM abaPaletten p  WITH (ReadUnCommitted) WHERE " + inBestand +
                      " )";

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {
                Mandant = man.Id,
                Type = (short)dispoType,
                BelId = faBelId,
                Artikelnummer = artikel,
                AuspraegungId = auspraegungId,
                LagerplatzId = platzId,
                LagerplatzNVE = platzIdVersandeinheit
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// The same stock-backed query across all other production documents: rows need a BelID
        /// above 0 that differs from excludeFaBelId, and article and characteristic are required.
        /// </summary>
        public static ReservierungenList GetVersandeinheitReservierungenForFertigungAndereFa(Mandant man, string artikel, int auspraegungId, int? platzId, int? platzIdVersandeinheit, int excludeFaBelId)
        {
            DispositionsTyp dispoType = DispositionsTyp.Fertigung;

            string clause = @"Mandant = @Mandant AND Type = @Type AND (BelID > 0) AND (NOT BelID = @BelID) AND Artikelnummer = @Artikelnummer" +
                            " AND AuspraegungID = @AuspraegungID AND ISNULL(Versandeinheit, 0) > 0 AND IstGeloescht = 0";

            if (platzId.HasValue)
                clause += @" AND ISNULL(PlatzID, 0) = @LagerplatzID";

            var inBestand = "p.Mandant = abaReservierungen.Mandant AND p.Versandeinheit = abaReservierungen.Versandeinheit AND p.Belegjahr = abaReservierungen.Belegjahr AND p.IstInBestand = -1";

            if (platzIdVersandeinheit.HasValue)
                inBestand += " AND ISNULL(p.LagerplatzID, 0) = @LagerplatzNVE";

            clause += " AND EXISTS(" +
                      "   SELECT 1 FROM abaPaletten p  WITH (ReadUnCommitted) WHERE " + inBestand +
                      " )";

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {
                Mandant = man.Id,
                Type = (short)dispoType,
                BelId = excludeFaBelId,
                Artikelnummer = artikel,
                AuspraegungId = auspraegungId,
                LagerplatzId = platzId,
                LagerplatzNVE = platzIdVersandeinheit
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// Production rows of a shipping unit, leaving out those of one capture document or
        /// position. The exclusion counts NULL as 0, so an exclude value of 0 drops the rows that
        /// have no MdeBelID.
        /// </summary>
        public static ReservierungenList GetVersandeinheitReservierungenForFertigung(Mandant man, long versandeinheit, short belegjahr, int? stId, long? excludeMdeBelId, int? excludeMdeBelPosId)
        {
            DispositionsTyp dispoType = DispositionsTyp.Fertigung;

            var clause = @"Mandant = @Mandant AND Type = @Type AND Versandeinheit = @Versandeinheit AND Belegjahr = @Belegjahr AND BelID > 0 AND IstGeloescht = 0";
            if (stId.HasValue)
                clause += @" AND StID = @StID";

            if (excludeMdeBelId.HasValue)
                clause += @" AND NOT ISNULL(MdeBelID, 0) = @MdeBelID";
            if (excludeMdeBelPosId.HasValue)
                clause += @" AND NOT ISNULL(MdeBelPosID, 0) = @MdeBelPosID";

            var clause2 = GetSelectStatementWithUserfields(man, clause);

            var param = new
            {
                Mandant = man.Id,
                Type = (short)dispoType,
                Versandeinheit = versandeinheit,
                Belegjahr = belegjahr,
                StID = stId,
                MdeBelId = excludeMdeBelId.GetValueOrDefault(),
                MdeBelPosId = excludeMdeBelPosId.GetValueOrDefault(),
            };

            ReservierungenList result = new ReservierungenList();
            result.AddRange(GenericDeviceDapper.Query<Items.Reservierung>(man.MainDevice, clause2, param));
            return result;
        }

        /// <summary>
        /// Shorthand for the nullable GetList. It always sets mitVersandeinheit, so besides
        /// matching the given unit the row's unit must be above 0; deleted rows are included unless
        /// istGeloescht is given.
        /// </summary>
        public static ReservierungenList GetVersandeinheitReservierungen(Mandant man, long versandeinheit, short belegjahr, int? stId = null,
                                                                           DispositionsTyp? dispoType = null,
                                                                           int? belId = null, bool? istGeloescht = null)
        {
            return GetList(man,
                            dispoType: dispoType,
                            versandeinheit: versandeinheit,
                            belegjahr: belegjahr,
                            stId: stId,
                            belId: belId,
                            mitVersandeinheit: true,
                            istGeloescht: istGeloescht);
        }

        /// <summary>
        /// Returns the storage location keys that the given type may reserve from: customer orders
        /// use the sales flag, production and planning use the PPS flag, both stored as -1. Any
        /// other type returns null rather than an empty array.
        /// </summary>
        public static string[] GetLagerOrte(Mandant man, DispositionsTyp dispoTyp, bool ignoreSperrLager)
        {
            var clause = "SELECT Lagerkennung FROM ELBELORLagerorte with (readuncommitted) WHERE Mandant = @Mandant";
            if (dispoTyp == DispositionsTyp.Kundenauftrag)
            {
                clause += " AND ISNULL(USER_ReservierungVerkauf,0) = -1";
            }
            else if (dispoTyp == DispositionsTyp.Fertigung || dispoTyp == DispositionsTyp.Disposition)
            {
                clause += " AND ISNULL(USER_ReservierungPps,0) = -1";
            }
            else
            {
                return null;
            }

            // With ignoreSperrLager set, blocked locations are left out; NULL counts as not
            // blocked.
            if (ignoreSperrLager)
            {
                clause += " AND ISNULL(ELBELORLagerorte.IstSperrlager, 0) = 0";
            }

            var param = new
            {
                Mandant = man.Id,
            };

            return GenericDeviceDapper.QueryString(man.MainDevice, clause, param).ToArray();

        }

        /// <summary>
        /// Gibt alle Lagerorte zurück, welche ausschließlich von PPS ODER Verkauf gesperrt werden. Lagerort welche sowohl von Verkauf ALS AUCH PPS gesperrt werden, werden nicht berücksichtigt.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="dispoTypes"></param>
        /// <param name="ignoreSperrLager"></param>
        /// <returns></returns>
        public static string[] GetExclusiveLagerOrte(Mandant man, List<DispositionsTyp> dispoTypes, bool ignoreSperrLager)
        {
            // Returns locations flagged for only one side. If the list holds Kundenauftrag, the
            // sales-only set is returned even when production types are present as well; a list
            // without any of the three types returns null.
            var clause = "SELECT Lagerkennung FROM ELBELORLagerorte with (readuncommitted) WHERE Mandant = @Mandant";
            if (dispoTypes.Contains(DispositionsTyp.Kundenauftrag))
            {
                clause += " AND ISNULL(USER_ReservierungVerkauf,0) = -1";
                clause += " AND ISNULL(USER_ReservierungPps,0) != -1";
            }
            else if (dispoTypes.Contains(DispositionsTyp.Fertigung) || dispoTypes.Contains(DispositionsTyp.Disposition))
            {
                clause += " AND ISNULL(USER_ReservierungPps,0) = -1";
                clause += " AND ISNULL(USER_ReservierungVerkauf,0) != -1";
            }
            else
            {
                return null;
            }

            if (ignoreSperrLager)
            {
                clause += " AND ISNULL(ELBELORLagerorte.IstSperrlager, 0) = 0";
            }

            var param = new
            {
                Mandant = man.Id,
            };

            return GenericDeviceDapper.QueryString(man.MainDevice, clause, param).ToArray();

        }

        /// <summary>
        /// Returns locations flagged for both sales and PPS; these comparisons have no ISNULL, so a
        /// NULL flag fails them.
        /// </summary>
        public static string[] GetCrossLagerOrte(Mandant man, bool ignoreSperrLager)
        {
            var clause = "SELECT Lagerkennung FROM ELBELORLagerorte with (readuncommitted) WHERE Mandant = @Mandant AND USER_ReservierungVerkauf = -1  AND USER_ReservierungPps = -1";
            if (ignoreSperrLager)
            {
                clause += " AND ISNULL(ELBELORLagerorte.IstSperrlager, 0) = 0";
            }

            var param = new
            {
                Mandant = man.Id,
            };

            return GenericDeviceDapper.QueryString(man.MainDevice, clause, param).ToArray();
        }

        /// <summary>
        /// Adds to list each loaded entry whose key it does not hold yet, with both quantities set
        /// to 0. A later Save(list) then deletes those rows, because the list save removes entries
        /// with zero base quantity. The loaded items are changed in place, so listLoaded sees the
        /// zeroed quantities too.
        /// </summary>
        public static void MergeWithLoaded(belnetor.Sage100.Integration.Reservierung.Items.ReservierungenList list, belnetor.Sage100.Integration.Reservierung.Items.ReservierungenList listLoaded)
        {
            foreach (var r in listLoaded.Where(r => !list.Exists(r2 => r.ReservierungsId == r2.ReservierungsId)))
            {
                r.MengeBasis = 0;
                r.MengeLager = 0;
                list.Add(r);
            }
        }
    }
}
