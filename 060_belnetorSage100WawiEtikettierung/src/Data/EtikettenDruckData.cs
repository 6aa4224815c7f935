/*
 * Stores and reads label print data in four tables: labels (abaDruckEtiketten) and their details,
 * batch analyses and nutrient rows, all through Dapper. Insert and Update turn each label and its
 * child objects into parameter sets, queue one command per table (or one per child row), then run
 * the commands in order inside a transaction. If the caller passes no transaction, they open their
 * own and commit or roll it back. The read methods filter labels by Mandant, ConnId and
 * DruckjobId, then load each label's child rows by its ID. The remaining methods set flags or
 * counts on label rows, or delete every row that belongs to a connection id.
 */
using belnetor.Shared.Data;
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Wawi.Etikettierung.Entities;

namespace belnetor.Sage100.Wawi.Etikettierung.Data
{
	public static class EtikettenDruckData
	{
		/// <summary>
		/// Writes a whole print job's labels. It inserts the job itself if it is new, numbers the
		/// labels consecutively, and inserts the label, detail, analysis and nutrient rows. A
		/// transaction passed in by the caller is used but never committed, rolled back or disposed
		/// here.
		/// </summary>
		public static void Insert(IDbConnection conn, IDbTransaction trans, int connId, short manId, List<DruckArtikelItem> etiketten, DruckJobItem druckJob) 
		{
			var sqlList = new List<CommandDefinition>();

            var etikettenList = new List<DynamicParameters>();
            var etikettDetailsList = new List<DynamicParameters>();
            var etikettChargenAnalysenList = new List<DynamicParameters>();
            var etikettNaehrwerteList = new List<DynamicParameters>();

            // True only while this method owns the transaction. The finally block uses it to tell
            // an unfinished owned transaction from a finished or borrowed one.
            var doTransaction = false;
            try
            {
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    doTransaction = true;
                }

                //first, insert the print job
                if (druckJob.Id == 0)
                    DruckJobData.Insert(conn, trans, druckJob);

                // The labels get consecutive sub-ids starting at the job's next id. For example,
                // if GetNextId returns 5, three labels get 5, 6 and 7.
                int subId = druckJob.GetNextId();

                foreach (var etikett in etiketten)
                {
                    // Overwrites the Mandant on the caller's objects, so every label is written
                    // under manId whatever it held before.
                    etikett.Mandant = manId;
                    etikett.SetDruckProperties(druckJob.Id, connId, subId);
                    etikettenList.Add(etikett.GetDynamicParameters());
                    // Each label needs a non-null DruckEtikettDetails. A null here throws, and an
                    // owned transaction is then rolled back.
                    etikettDetailsList.Add(etikett.DruckEtikettDetails.GetDynamicParameters());
                    etikett.DruckEtikettChargenAnalysen.ForEach(p => etikettChargenAnalysenList.Add(p.GetDynamicParameters()));
                    etikett.DruckEtikettNaehrwerte.ForEach(p => etikettNaehrwerteList.Add(p.GetDynamicParameters()));
                    subId++;
                }
                if (etikettenList.Count > 0)
                {
                    // Label and detail rows each go out as one command with a list of parameter
                    // sets, which Dapper runs once per set.
                    sqlList.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<DruckArtikelItem>(conn, trans, "abaDruckEtiketten", null, null, false), etikettenList, trans));
                }
                if (etikettDetailsList.Count > 0)
					sqlList.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<DruckArtikelItemDetailItem>(conn, trans, "abaDruckEtikettenDetails", null, null, true), etikettDetailsList, trans));

                if (etikettChargenAnalysenList.Count > 0)
                    etikettChargenAnalysenList.ForEach(p => sqlList.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<DruckArtikelItemChargenAnalysen>(conn, trans, "abaDruckEtikettenChargenAnalysen", null, null, true), p, trans)));

                if (etikettNaehrwerteList.Count > 0)
                    etikettNaehrwerteList.ForEach(p => sqlList.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<DruckArtikelItemNaehrwert>(conn, trans, "abaDruckEtikettenNaehrwerte", null, null, true), p, trans)));

                // Commands run in the order queued: labels, details, analyses, then nutrients.
                sqlList.ForEach(e => conn.Execute(e));

                if (doTransaction)
                {
                    trans.Commit();
                    trans.Dispose();
                }

                // Cleared after a successful commit, so the finally block does not roll back. Any
                // exception before this line leaves it true for an owned transaction.
                doTransaction = false;
            }
            finally
            {
                // Only reached with the flag still set when something threw. The rollback is
                // wrapped so the transaction is disposed even if the rollback itself fails.
                if (doTransaction)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                }
            }
		}

		/// <summary>
		/// Same flow as Insert, but it neither inserts the job nor sets Mandant or print
		/// properties. The update statements rely on the values already present on each item and
		/// its child objects.
		/// </summary>
		public static void Update(IDbConnection conn, IDbTransaction trans, int connId, short manId, List<DruckArtikelItem> etiketten) 
		{
            var sqlList = new List<CommandDefinition>();

            var etikettenList = new List<DynamicParameters>();
            var etikettDetailsList = new List<DynamicParameters>();
            var etikettChargenAnalysenList = new List<DynamicParameters>();
            var etikettNaehrwerteList = new List<DynamicParameters>();

            var doTransaction = false;
            try
            {
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    doTransaction = true;
                }

                // As in Insert, every label must carry a non-null details object.
                foreach (var etikett in etiketten)
                {
                    etikettenList.Add(etikett.GetDynamicParameters());
                    etikettDetailsList.Add(etikett.DruckEtikettDetails.GetDynamicParameters());
                    etikett.DruckEtikettChargenAnalysen.ForEach(p => etikettChargenAnalysenList.Add(p.GetDynamicParameters()));
                    etikett.DruckEtikettNaehrwerte.ForEach(p => etikettNaehrwerteList.Add(p.GetDynamicParameters()));
                }

                // An empty label list queues no label command. Child commands are still skipped
                // only when their own lists are empty.
                if (etikettenList.Count > 0)
                    sqlList.Add(new CommandDefinition(SqlBuilder.GetSqlUpdateString<DruckArtikelItem>(conn, trans, "abaDruckEtiketten", null, null, false), etikettenList, trans));

                if (etikettDetailsList.Count > 0)
                    sqlList.Add(new CommandDefinition(SqlBuilder.GetSqlUpdateString<DruckArtikelItemDetailItem>(conn, trans, "abaDruckEtikettenDetails", null, null, true), etikettDetailsList, trans));

                if (etikettChargenAnalysenList.Count > 0)
                    etikettChargenAnalysenList.ForEach(p => sqlList.Add(new CommandDefinition(SqlBuilder.GetSqlUpdateString<DruckArtikelItemChargenAnalysen>(conn, trans, "abaDruckEtikettenChargenAnalysen", null, null, true), p, trans)));

                if (etikettNaehrwerteList.Count > 0)
                    etikettNaehrwerteList.ForEach(p => sqlList.Add(new CommandDefinition(SqlBuilder.GetSqlUpdateString<DruckArtikelItemNaehrwert>(conn, trans, "abaDruckEtikettenNaehrwerte", null, null, true), p, trans)));


                sqlList.ForEach(e => conn.Execute(e));


                // The owned-transaction handling is the same as in Insert: commit and dispose on
                // success, roll back and dispose in finally on failure.
                if (doTransaction)
                {
                    trans.Commit();
                    trans.Dispose();
                }

                doTransaction = false;
            }
            finally
            {
                if (doTransaction)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                }
            }
        }

		/// <summary>
		/// Loads the labels of one job, then fills each label's child data with three further
		/// queries. Ten labels therefore cost 31 queries in all.
		/// </summary>
		public static List<DruckArtikelItem> GetEtikettenList(IDbConnection conn, IDbTransaction trans, int connId, int druckjobId, short manId)
		{
			var sql = @"select * from abaDruckEtiketten where Mandant = @Mandant AND ConnId = @ConnId AND DruckjobId = @DruckjobId ";
			var param = new { Mandant = manId, ConnId = connId, DruckjobId = druckjobId };
			var res = conn.QueryWithUserFields<DruckArtikelItem>(sql, param, trans).ToList();
			res.ForEach(p => { 
								// The label's ID is passed as the sub-id that the child tables are
								// filtered on. Details stay null when no row matches.
								p.DruckEtikettDetails = GetDetails(conn, trans, connId, druckjobId, p.ID, manId);
                                p.DruckEtikettChargenAnalysen = GetChargenAnalysen(conn, trans, connId, druckjobId, p.ID, manId);
                                p.DruckEtikettNaehrwerte = GetNaehrwerte(conn, trans, connId, druckjobId, p.ID, manId);
            });
			return res;
		}

		/// <summary>
		/// A NULL IstGedruckt counts as not printed. Rows set to -1 by SetDruckEtikettenIstGedruckt
		/// are left out. This query does not filter by ConnId and loads no child data.
		/// </summary>
		public static List<DruckArtikelItem> GetEtikettenListUngedruckt(IDbConnection conn, IDbTransaction trans, short manId)
		{
			var sql = @"select * from abaDruckEtiketten where Mandant = @Mandant and isnull(IstGedruckt, 0) = 0 ";
            var param = new { Mandant = manId };
			var res = conn.QueryWithUserFields<DruckArtikelItem>(sql, param, trans).ToList();
			return res;
		}

		/// <summary>
		/// Runs four deletes in one batch. Every row with this ConnId is removed, across all
		/// Mandant values and print jobs.
		/// </summary>
		public static void ClearTables(IDbConnection conn, IDbTransaction trans, int connId)
		{
			var sql = @"delete from abaDruckEtiketten where ConnId = @connId; delete from abaDruckEtikettenDetails where ConnId = @connId; delete from abaDruckEtikettenChargenAnalysen where ConnId = @connId; delete from abaDruckEtikettenNaehrwerte where ConnId = @connId";
			var param = new { connId = connId };
            conn.Execute(sql, param, trans);
		}

		/// <summary>
		/// Returns the first matching detail row, or null when there is none.
		/// </summary>
		private static DruckArtikelItemDetailItem GetDetails(IDbConnection conn, IDbTransaction trans, int connId, int druckjobId, int druckjobSubId, short manId)
		{
			var sql = @"select * from abaDruckEtikettenDetails where Mandant = @Mandant AND ConnId = @ConnId AND DruckjobId = @DruckjobId AND ID = @DruckjobSubId ";
            var param = new { Mandant = manId, ConnId = connId, DruckjobId = druckjobId, DruckjobSubId = druckjobSubId};
            return conn.QueryWithUserFields<DruckArtikelItemDetailItem>(sql, param, trans).FirstOrDefault();
		}

        /// <summary>
        /// Returns an empty list when the label has no analysis rows.
        /// </summary>
        private static List<DruckArtikelItemChargenAnalysen> GetChargenAnalysen(IDbConnection conn, IDbTransaction trans, int connId, int druckjobId, int druckjobSubId, short manId)
        {
            var sql = @"select * from abaDruckEtikettenChargenAnalysen where Mandant = @Mandant AND ConnId = @ConnId AND DruckjobId = @DruckjobId AND ID = @DruckjobSubId ";
            var param = new { Mandant = manId, ConnId = connId, DruckjobId = druckjobId, DruckjobSubId = druckjobSubId };
            return conn.QueryWithUserFields<DruckArtikelItemChargenAnalysen>(sql, param, trans).ToList();
        }

        /// <summary>
        /// Returns an empty list when the label has no nutrient rows.
        /// </summary>
        private static List<DruckArtikelItemNaehrwert> GetNaehrwerte(IDbConnection conn, IDbTransaction trans, int connId, int druckjobId, int druckjobSubId, short manId)
        {
            var sql = @"select * from abaDruckEtikettenNaehrwerte where Mandant = @Mandant AND ConnId = @ConnId AND DruckjobId = @DruckjobId AND ID = @DruckjobSubId ";
            var param = new { Mandant = manId, ConnId = connId, DruckjobId = druckjobId, DruckjobSubId = druckjobSubId };
            return conn.QueryWithUserFields<DruckArtikelItemNaehrwert>(sql, param, trans).ToList();
        }

        /// <summary>
        /// Sets IstGedruckt to -1 only on the job's labels whose report and printer names match
        /// exactly. Labels printed with another report or printer stay unprinted.
        /// </summary>
        public static void SetDruckEtikettenIstGedruckt(IDbConnection conn, IDbTransaction trans, int connId, int druckjobId, short manId, string report, string printer)
        {
            var sql = "UPDATE abaDruckEtiketten set IstGedruckt = -1 where ConnID = @connId and DruckJobId = @druckjobId and Mandant = @manId and BerichtName = @report and DruckerName = @printer";
            var param = new { connId = connId, druckjobId = druckjobId, manId = manId, report = report, printer = printer };
            conn.Execute(sql, param, trans);
        }

		/// <summary>
		/// Sets IstTemporaer to -1 on every label of the job for this connection and Mandant.
		/// </summary>
		public static void SetDruckEtikettenNotIstTemporaer(IDbConnection conn, IDbTransaction trans, int connId, int druckjobId, short manId)
		{
			var sql = "UPDATE abaDruckEtiketten set IstTemporaer = -1 where ConnID = @connId and DruckJobId = @druckjobId and Mandant = @manId";
			var param = new { connId = connId, druckjobId = druckjobId, manId = manId};
			conn.Execute(sql, param, trans);
		}

        /// <summary>
        /// Writes the label count to the single label row whose ID matches druckjobSubId within the
        /// job.
        /// </summary>
        public static void SaveAnzahl(IDbConnection conn, IDbTransaction trans, int connId, int druckjobId, short manId, int anzahl, int druckjobSubId)
        {
            var sql = "UPDATE abaDruckEtiketten set AnzahlEtiketten = @Anzahl where ConnID = @connId and DruckJobId = @druckjobId and Mandant = @manId and ID = @druckjobSubId";
            var param = new { connId = connId, druckjobId = druckjobId, manId = manId, Anzahl = anzahl, druckjobSubId = druckjobSubId };
            conn.Execute(sql, param, trans);
        }
    }
}
