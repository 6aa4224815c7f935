/*
 * Reads and writes feedback records in abaMdeRueckmeldungen, or in history mode
 * abaMdeHistorieRueckmeldungen, keyed by Mandant, record ID, MachineID, ReferenzBelID and
 * ReferenzBelPosID. Every read left-joins ELBELORPpsFaBelege to add Artikelnummer and
 * AuspraegungId and computes IstZeit. Each record read then passes through SetDefaults, which
 * keeps copies of the loaded values and loads the article. Save generates an ID for new standard
 * records and upserts the whole record, while the update methods change only the link, error or
 * status columns. The batch ClearError selects failed records and resets them one by one.
 */
using belnetor.Shared.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading;

namespace belnetor.Mde
{
    public static class MdeRueckmeldungenData
    {
        #region Fields
        public const string TableMdeRueckmeldungen = "abaMdeRueckmeldungen";
        public const string TableMdeRueckmeldungenHistorie = "abaMdeHistorieRueckmeldungen";
        /// <summary>
        /// The reads fill these names from the join and the DATEDIFF expression rather than from
        /// the feedback table. They are handed to the upsert builder as the ignore list.
        /// </summary>
        private const string _ignoreProperties = "Artikelnummer, AuspraegungId, IstZeit";
        /// <summary>
        /// The five-column record key; Execute takes its values from the MdeRueckmeldung passed as
        /// the parameter object. _clauseSelect is the same condition with the alias r used by the
        /// joined selects.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and MDERueckmeldungID = @MDERueckmeldungID and MachineID = @MachineId and ReferenzBelID = @ReferenzBelID and ReferenzBelPosID = @ReferenzBelPosID";
        private const string _clauseSelect = "r.Mandant = @Mandant and r.MDERueckmeldungID = @MDERueckmeldungID and r.MachineID = @MachineId and r.ReferenzBelID = @ReferenzBelID and r.ReferenzBelPosID = @ReferenzBelPosID";
        #endregion

        #region Access
        /// <summary>
        /// Historie maps to the history table; every other mode gives the standard table.
        /// </summary>
        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Historie:
                    return TableMdeRueckmeldungenHistorie;
            }
            return TableMdeRueckmeldungen;
        }
        public static MdeRueckmeldung Get(IDbConnection conn, IDbTransaction trans, Int16 manId, Int64 mdeRueckmeldungID, string machineId, int referenzBelID, int referenzBelPosID, TableMode tableMode = TableMode.Standard)
        {
            // IstZeit is the seconds between start and end times Leistungsgrad, e.g. 600 seconds
            // with Leistungsgrad 0.5 give 300. It is null if either time or Leistungsgrad is null.
            // The left join keeps records without a matching production document, leaving
            // Artikelnummer null.
            string sql = $"select r.*, DATEDIFF(s, r.DatumZeitStart, r.DatumZeitEnde) * r.Leistungsgrad as IstZeit, b.Artikelnummer, b.AuspraegungId from " +
                $"{GetModeTable(tableMode)} r with (readuncommitted) left join[ELBELORPpsFaBelege] b with (readuncommitted) on b.Mandant = r.Mandant and b.BelId = r.ReferenzBelId " +
                $"where {_clauseSelect}";

            var item = conn.QueryFirstOrDefault<MdeRueckmeldung>(sql, new
            {
                Mandant = manId,
                MDERueckmeldungID = mdeRueckmeldungID,
                MachineId = machineId,
                ReferenzBelID = referenzBelID,
                ReferenzBelPosID = referenzBelPosID
            }, trans);
            // QueryFirstOrDefault gives null when no record matches the key, and that null is
            // returned without SetDefaults.
            if (item != null)
                SetDefaults(conn, trans, item);
            return item;
        }
        private static Int64 GetNextMdeRueckmeldungId()
        {
            // Pausing a millisecond first makes it unlikely that back-to-back calls on one thread
            // read the same clock millisecond.
            Thread.Sleep(1);
            // The ID is local time written as two-digit year, month, day, 24-hour hour, minute,
            // second and millisecond. These form 15 digits, which fit in Int64.
            return Int64.Parse(DateTime.Now.ToString("yyMMddHHmmssfff"));
        }
        /// <summary>
        /// Copies start, end and both quantities into the Load properties as read. The article is
        /// looked up only when Artikelnummer is not blank, so records without a joined document
        /// keep ArtikelItem null.
        /// </summary>
        private static void SetDefaults(IDbConnection conn, IDbTransaction trans, MdeRueckmeldung mdeRueckmeldung)
        {
            mdeRueckmeldung.DatumZeitStartLoad = mdeRueckmeldung.DatumZeitStart;
            mdeRueckmeldung.DatumZeitEndeLoad = mdeRueckmeldung.DatumZeitEnde;
            mdeRueckmeldung.MengeLoad = mdeRueckmeldung.Menge;
            mdeRueckmeldung.MengeGutLoad = mdeRueckmeldung.MengeGut;

            if (!string.IsNullOrWhiteSpace(mdeRueckmeldung.Artikelnummer))
                mdeRueckmeldung.ArtikelItem = ArtikelData.Get(conn, trans, mdeRueckmeldung.Mandant, mdeRueckmeldung.Artikelnummer, true);
        }
        /// <summary>
        /// Returns the records of one production document position that have a start time but no
        /// end time yet.
        /// </summary>
        public static List<MdeRueckmeldung> GetOpenedRueckmeldungen(IDbConnection conn, IDbTransaction trans, Int16 manId, int faBelId, int faBelPosId, TableMode tableMode)
        {
            string sql = $"select r.*, DATEDIFF(s, r.DatumZeitStart, r.DatumZeitEnde) * r.Leistungsgrad as IstZeit, b.Artikelnummer, b.AuspraegungId from " +
                $"{GetModeTable(tableMode)} r with (readuncommitted) left join[ELBELORPpsFaBelege] b with (readuncommitted) on b.Mandant = r.Mandant and b.BelId = r.ReferenzBelId " +
                $"where r.Mandant = @Mandant and r.ReferenzBelID = @faBelId and r.ReferenzBelPosID = @faBelPosId and not r.DatumZeitStart is null and r.DatumZeitEnde is null";

            // ToList completes the result before SetDefaults runs its article lookups on the same
            // connection.
            List<MdeRueckmeldung> items = conn.Query<MdeRueckmeldung>(sql, new { Mandant = manId, faBelId = faBelId, faBelPosId = faBelPosId }, trans, true).ToList();
            items.ForEach(r => SetDefaults(conn, trans, r));
            return items;
        }
        public static List<MdeRueckmeldung> GetOpenedRueckmeldungen(IDbConnection conn, IDbTransaction trans, Int16 manId, int faBelId, int faBelPosId, string mdeErfasser, TableMode tableMode)
        {
            var items = GetOpenedRueckmeldungen(conn, trans, manId, faBelId, faBelPosId, tableMode);
            // Case-insensitive match on the start user; a record with null MdeErfasserStart is
            // skipped.
            return items.Where(r => r.MdeErfasserStart?.ToLower() == mdeErfasser.ToLower()).ToList();
        }
        /// <summary>
        /// Selects finished records of the given Typ values, meaning both times are set, there is
        /// no FaRueckMeldungID and Status is 0 or null, ordered by document and position. A
        /// selectTopData above 0 limits the count with top; 0 or less returns all matches.
        /// </summary>
        public static List<MdeRueckmeldung> Get2Verarbeiten(IDbConnection conn, IDbTransaction trans, Int16 manId, Int16[] rueckmeldungTypen, int selectTopData)
        {
            string sql = $"select {((selectTopData > 0) ? $"top {selectTopData}" : "")} r.*, DATEDIFF(s, r.DatumZeitStart, r.DatumZeitEnde) * r.Leistungsgrad as IstZeit, b.Artikelnummer, b.AuspraegungId from " +
                $"{GetModeTable(TableMode.Standard)} r with (readuncommitted) left join[ELBELORPpsFaBelege] b with (readuncommitted) on b.Mandant = r.Mandant and b.BelId = r.ReferenzBelId " +
                $"where r.Mandant = @Mandant and r.Typ IN @Typen and isnull(r.FaRueckMeldungID, 0) = 0 and isnull(r.[Status], 0) = 0 and r.DatumZeitStart IS NOT NULL and r.DatumZeitEnde IS NOT NULL order by r.ReferenzBelId, r.ReferenzBelPosID";

            List<MdeRueckmeldung> items = conn.QueryWithUserFields<MdeRueckmeldung>(sql, new { Mandant = manId, Typen = rueckmeldungTypen }, trans, true).ToList();
            items.ForEach(r => SetDefaults(conn, trans, r));
            return items;
        }
        #endregion

        #region Save
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeRueckmeldung item, TableMode tableMode)
        {
            var table = GetModeTable(tableMode);

            // Move to Historie Table
            if (item.MdeRueckMeldungID != 0 && tableMode == TableMode.Historie)
                Delete(conn, trans, item, tableMode);

            // Generate Id
            if (item.MdeRueckMeldungID == 0 && tableMode == TableMode.Standard)
                item.MdeRueckMeldungID = GetNextMdeRueckmeldungId();

            // The upsert is built for the chosen table and keyed on _clause, then run with the
            // item as its parameter object. All five key values must therefore be set at this
            // point.
            var sql = SqlBuilder.GetSqlUpsertString<MdeRueckmeldung>(conn, trans, table, _clause, null, _ignoreProperties, true);
            conn.Execute(sql, item, trans);
        }
        /// <summary>
        /// Deletes by the five-column key taken from item; when no row matches, nothing is removed
        /// and no error is raised.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, MdeRueckmeldung item, TableMode tableMode = TableMode.Standard)
        {
            string sql = $"delete from {GetModeTable(tableMode)} where Mandant = @Mandant and MDERueckmeldungID = @MDERueckmeldungID and MachineID = @MachineId and ReferenzBelID = @ReferenzBelID and ReferenzBelPosID = @ReferenzBelPosID;";
            conn.Execute(sql, item, trans);
        }
        public static void UpdateFaRueckMeldungID(IDbConnection conn, IDbTransaction trans, MdeRueckmeldung mdeRueckmeldung)
        {
            // A null or 0 FARueckMeldungID leaves the record untouched, so only a real link is
            // written.
            if (mdeRueckmeldung.FARueckMeldungID.GetValueOrDefault() == 0) return;

            // Always targets the standard table and also stamps StatusBearbeiter and StatusDatum
            // from the item.
            string sql = $"update {GetModeTable(TableMode.Standard)} SET FARueckMeldungID = @FARueckMeldungID, StatusBearbeiter = @StatusBearbeiter, StatusDatum = @StatusDatum where Mandant = @Mandant and MDERueckmeldungID = @MDERueckmeldungID and MachineID = @MachineId and ReferenzBelID = @ReferenzBelID and ReferenzBelPosID = @ReferenzBelPosID";

            conn.Execute(sql, mdeRueckmeldung, trans);
        }
        public static void UpdateError(IDbConnection conn, IDbTransaction trans, MdeRueckmeldung mdeRueckmeldung)
        {
            if (mdeRueckmeldung == null) return;

            // Writes MdeFehler, MdeWarnungen, Status and the status stamp from the item into the
            // standard table; all other columns stay unchanged.
            string sql = $"update {GetModeTable(TableMode.Standard)} SET  MdeFehler=@MdeFehler, MdeWarnungen=@MdeWarnungen, [Status] = @Status, StatusBearbeiter = @StatusBearbeiter, StatusDatum = @StatusDatum where Mandant = @Mandant and MDERueckmeldungID = @MDERueckmeldungID and MachineID = @MachineId and ReferenzBelID = @ReferenzBelID and ReferenzBelPosID = @ReferenzBelPosID";
            conn.Execute(sql, mdeRueckmeldung, trans);
        }
        /// <summary>
        /// Selects unlinked records with a non-zero Status whose DatumZeitEnde is no earlier than
        /// today's midnight minus errorResetMinutes. StatusDatum, or DatumZeitEnde when StatusDatum
        /// is null, must also be at least errorResetMinutesWait minutes old. Example:
        /// errorResetMinutes 1440 and a wait of 30 take records that ended since the previous
        /// midnight and whose last status change is 30 or more minutes old.
        /// </summary>
        public static void ClearError(IDbConnection conn, IDbTransaction trans, Int16 manId, string benutzerStatus, Int16 errorResetMinutes, Int16 errorResetMinutesWait, TableMode tableMode = TableMode.Standard)
        {
            string sql = $"select * from {GetModeTable(tableMode)} with (readuncommitted) where Mandant = @Mandant and DatumZeitEnde >= @DatumZeitEnde and isnull(StatusDatum, DatumZeitEnde) <= DateAdd(Minute, @errorResetMinutesWait * -1, GetDate()) and isnull(FaRueckMeldungID, 0) = 0 and isnull([Status], 0) != 0";
            // The end cutoff is counted from DateTime.Now.Date, i.e. local midnight, not the
            // current time. The wait is compared against the database server's GetDate().
            var items = conn.Query<MdeRueckmeldung>(sql, new { Mandant = manId, DatumZeitEnde = DateTime.Now.Date.AddMinutes(errorResetMinutes * -1), errorResetMinutesWait = errorResetMinutesWait }, trans, true);
            foreach (var item in items)
            {
                item.StatusBearbeiter = benutzerStatus;
                item.StatusDatum = DateTime.Now;
                // Each reset is a separate update of the standard table, whatever tableMode the
                // select used, and all of them run inside trans.
                ClearError(conn, trans, item);
            }
        }
        public static void ClearError(IDbConnection conn, IDbTransaction trans, MdeRueckmeldung mdeRueckmeldung)
        {
            if (mdeRueckmeldung == null) return;

            // Sets errors and warnings to NULL and Status to 0, and records who reset the row and
            // when.
            string sql = $"update {GetModeTable(TableMode.Standard)} set MdeFehler = NULL, MdeWarnungen = NULL, [Status] = 0, StatusBearbeiter = @StatusBearbeiter, StatusDatum = @StatusDatum where Mandant = @Mandant and MDERueckmeldungID = @MDERueckmeldungID and MachineID = @MachineId and ReferenzBelID = @ReferenzBelID and ReferenzBelPosID = @ReferenzBelPosID;";
            conn.Execute(sql, mdeRueckmeldung, trans);
        }
        #endregion
    }
}
