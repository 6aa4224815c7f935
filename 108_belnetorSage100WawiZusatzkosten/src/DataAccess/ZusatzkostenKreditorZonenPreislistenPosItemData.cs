using System.Collections.Generic;
using System.Linq;

using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;



namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
	/// <summary>
	/// IDs für Kreditoren-Zonenpreislisten-Preisstaffel verwalten
	/// </summary>
	public static class ZusatzkostenKreditorZonenPreislistenPosItemData {

		#region Fields (4) 

		/// <summary>
		/// Same filter as the literal in the select and update statements below; changing only one
		/// of them makes the statements disagree.
		/// </summary>
		private const string Clause = "ID = @ID";
		private const string ClausePreisliste = "Mandant = @Mandant AND PreislistenID = @PreislistenID";
	    private const string Table = "abaZusatzkostenKreditorZonenPreislistenPos";

		#endregion Fields 

		#region Methods (11)

        /// <summary>
        /// Gibt eine Kredotren-Zonenpreisliste-Preisstaffel anhand der PK id zurück
        /// </summary>
        /// <param name="man"></param>
        /// <param name="id"></param>
        /// <returns></returns>
        public static ZusatzkostenKreditorZonenPreislistenPosItem Get(Mandant man, int id)
        {

            return man.MainDevice.QueryFirstOrDefault<ZusatzkostenKreditorZonenPreislistenPosItem>(SelectStatement,
               new
               {
                   ID = id
               });
        }


        /// <summary>
        /// Gibt alle Staffelpreise zu einer Preisliste zurück
        /// </summary>
        /// <param name="man"></param>
        /// <param name="mandantId"></param>
		/// <param name="preislistenId"></param>
        public static IList<ZusatzkostenKreditorZonenPreislistenPosItem> GetPreislistenPosList(Mandant man, short mandantId, int preislistenId)
        {
            string sql = SelectStatementPreisliste;
            var param = new
                            {
                                Mandant = mandantId,
								PreislistenID = preislistenId
                            };

            var zusatzkostenpreislistenposList = new List<ZusatzkostenKreditorZonenPreislistenPosItem>();
            zusatzkostenpreislistenposList.AddRange(man.MainDevice.Query<ZusatzkostenKreditorZonenPreislistenPosItem>(sql, param));

            // Sorted by cost type and then by starting quantity in memory, so the tiers of each
            // cost type come back in ascending order whatever order the query returns.
            zusatzkostenpreislistenposList = zusatzkostenpreislistenposList.OrderBy(p => p.Kostenart).ThenBy(p => p.AbMenge).ToList();

            return zusatzkostenpreislistenposList;
        }



        /// <summary>
        /// Einfügen einer Kreditoren-Zonenpreisliste-Preisstaffel
        /// </summary>
        /// <param name="man"></param>
        /// <param name="item"></param>
        public static void Insert(Mandant man, ZusatzkostenKreditorZonenPreislistenPosItem item)
        {
            // SCOPE_IDENTITY is appended to the insert so the new identity comes back in the same
            // batch; the item takes that ID, so a later Save updates instead of inserting again.
            item.Id = man.MainDevice.ExecuteScalar<int>(InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
            item.Dirty = false;
        }

        /// <summary>
        /// Löschen einer Kreditoren-Zonenpreisliste-Preisstaffel
        /// </summary>
        /// <param name="man"></param>
        /// <param name="item"></param>
        public static void Delete(Mandant man, ZusatzkostenKreditorZonenPreislistenPosItem item)
        {
            Delete(man, item.Id);
        }

        /// <summary>
        /// Löschen einer Kreditoren-Zonenpreisliste-Preisstaffel
        /// </summary>
        /// <param name="man"></param>
        /// <param name="id"></param>
        public static void Delete(Mandant man, int id)
        {
            man.MainDevice.Execute(DeleteStatement,
               new
               {
                   ID = id
               });
        }

        /// <summary>
        /// Updaten einer Kreditoren-Zonenpreisliste-Preisstaffel
        /// </summary>
        /// <param name="man"></param>
        /// <param name="item"></param>
        public static void Update(Mandant man, ZusatzkostenKreditorZonenPreislistenPosItem item)
        {
            man.MainDevice.Execute(UpdateStatement, item);
            item.Dirty = false;
        }

		/// <summary>
		/// Einfügen oder Updaten einer Kreditoren-Zonenpreisliste-Preisstaffel
		/// </summary>
		/// <param name="man"></param>
		/// <param name="item"></param>
		public static void Save(Mandant man, ZusatzkostenKreditorZonenPreislistenPosItem item)
		{
			// An Id of 0 marks an unsaved row. Any other value is sent as an update, so a nonzero
			// ID with no row in the table changes nothing.
			if (item.Id == 0)
				Insert(man, item);
			else
				Update(man, item);
		}

		/// <summary>
		/// Kopieren der Staffelpreise einer Kreditoren-Zonenpreisliste
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="preislistenIdSource">Id der zu kopierenden Preisliste</param>
		/// <param name="preislistenIdNew">Id der bereits upgedateten Preisliste</param>
		public static void CopyPreislistenPosItems(Mandant man, int preislistenIdSource, int preislistenIdNew)
		{
			try
			{
				// Copies every tier of the source price list and puts the new price list ID and
				// the passed client on the copies, as on the new price list. Rows already on the
				// target are kept, so running it twice duplicates the tiers.
				const string sql = @" INSERT INTO abaZusatzkostenKreditorZonenPreislistenPos (
									  PreislistenID, Mandant, 
									  Kostenart, AbMenge, Einzelpreis
									  )
							  SELECT  @IdNeu AS PreislistenID, @Mandant AS Mandant, 
									  Kostenart, AbMenge, Einzelpreis
									  FROM abaZusatzkostenKreditorZonenPreislistenPos
									  WHERE PreislistenID = @PreislistenID";

				var param = new
				{
					PreislistenID = preislistenIdSource,
					IdNeu = preislistenIdNew,
					Mandant = man.Id
				};

				man.MainDevice.Execute(sql, param);
			}
			catch (System.Exception ex)
			{
				// The exception is logged here and then rethrown unchanged, so the caller still
				// decides how to handle the failure.
				TraceLog.LogException(ex);
				throw;
			}
		}

		#endregion Methods 

		#region SQL-Befehle
        /// <summary>
        /// The statement texts are built once when the class is first used. The entity instance
        /// only supplies the column list, and ID is left out of the insert and update columns
        /// because it is the key.
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenKreditorZonenPreislistenPosItem(),
											    Table,
												null, "ID", false);

        private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenKreditorZonenPreislistenPosItem(), Table, "ID = @ID",
                                                null, false);

        private static readonly string SelectStatementPreisliste = SqlBuilder.GetSqlSelectString(new ZusatzkostenKreditorZonenPreislistenPosItem(), Table, ClausePreisliste,
                                                null, false);

        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenKreditorZonenPreislistenPosItem(),
                                                Table, "ID = @ID", "ID",
                                                false);

        private static readonly string DeleteStatement = "DELETE FROM " + Table + " WHERE ID = @ID";
		#endregion

	}
}
