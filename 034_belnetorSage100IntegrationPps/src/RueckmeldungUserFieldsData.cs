/*
 * Loads, caches, saves and deletes the user-field record of a feedback, which is kept in its own
 * table keyed by client, feedback id and batch id. The Rueckmeldung overloads cache the record in
 * the feedback's GarritixProperties and create an empty one with the field definitions when no row
 * exists. GarritixHandler handles the engine's feedback update and delete events: on update it
 * writes the cached record back, and on delete it removes the row of that feedback and batch.
 */
namespace belnetor.Sage100.Integration.Pps
{
	using Renlarex.Core.Tools;
	using Data;
	using Logging;
	using Renlarex.OfficeLine.Engine;
	using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
	using Renlarex.OfficeLine.Shared.Customizing;
	using belnetor.Shared.Data;
	
	
	using Renlarex.OfficeLine.Data;
    using System;
	using System.Linq;

	public static class RueckmeldungUserFieldsData
	{
		private const string UserFieldsClassName = "abaPpsRueckmeldung";
		private const string UserFieldsTableName = "abaPpsRueckmeldungenUserFields";
		private const string GarritixPropertyKey = "belnetorRueckmeldungUserExtension";

		public static RueckmeldungUserFieldsItem Get(Mandant man, int rueckmeldungId, int batchId)
		{
			var sql = String.Format("select * from {0} with (readuncommitted) where Mandant = @Mandant and RueckmeldungId = @RueckmeldungId and BatchId = @BatchId", UserFieldsTableName);

			var ret = man.MainDevice.QueryFirstOrDefault<RueckmeldungUserFieldsItem>(sql,
				new {
						Mandant = man.Id,
						RueckmeldungId = rueckmeldungId,
						BatchId = batchId
					});

			return ret;
		}

		public static RueckmeldungUserFieldsItem Get(Mandant man, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung rm)
		{
			// Once cached, the stored object is returned as is, and the result is null if it is
			// not a RueckmeldungUserFieldsItem. The table is not read again, so rows changed after
			// the first call are not seen.
			if (rm.GarritixProperties.ExistParameter(GarritixPropertyKey))
			{
				var userrm = rm.GarritixProperties.ObjectValues[GarritixPropertyKey] as RueckmeldungUserFieldsItem;
				return userrm;
			}
			else
			{
				var userrm = RueckmeldungUserFieldsData.Get(man, rm.RueckmeldungsHandle, rm.BatchHandle);

				// A new item gets only the field definitions; its key values are set later by
				// Save.
				if (userrm == null)
					userrm = new RueckmeldungUserFieldsItem
					{
						UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), UserFieldsClassName)
					};

				rm.GarritixProperties.ObjectValues[GarritixPropertyKey] = userrm;

				return userrm;
			}
		}

		public static void Save(Mandant man, RueckmeldungUserFieldsItem rueckmeldungItem)
		{
			// This overload, unlike the Rueckmeldung one, runs no delete first and does not take
			// its keys from a feedback, so the item must already carry them.
			var sqlIns = SqlBuilder.GetSqlSaveString<RueckmeldungUserFieldsItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), UserFieldsTableName, "Mandant = @Mandant and RueckmeldungId = @RueckmeldungId and BatchId = @BatchId");

			man.MainDevice.Execute(sqlIns, rueckmeldungItem);
		}

		/// <summary>
		/// Removes the row for this feedback id and the current batch before writing; rows of other
		/// batches are kept.
		/// </summary>
		public static void Save(Mandant man, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung rm)
		{
			var userrm = Get(man, rm);
			// The keys are copied from the feedback before writing because an item created by Get
			// carries none.
			userrm.RueckmeldungID = rm.RueckmeldungsHandle;
			userrm.Mandant = man.Id;
			userrm.BatchID = rm.BatchHandle;

			Delete(man, rm.RueckmeldungsHandle, rm.BatchHandle);

			var sqlIns = SqlBuilder.GetSqlSaveString<RueckmeldungUserFieldsItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), UserFieldsTableName, "Mandant = @Mandant and RueckmeldungId = @RueckmeldungId and BatchId = @BatchId");

			man.MainDevice.Execute(sqlIns, userrm);
		}

		public static void Delete(Mandant man, int rueckmeldungId, int? batchId)
		{
			string delComm = "delete from abaPpsRueckmeldungenUserFields where Mandant = @Mandant and RueckmeldungId = @RueckmeldungId";
			// A null batchId removes the rows of every batch for the feedback. The BatchId
			// parameter is still passed but is not referenced then.
			if (batchId.HasValue)
				delComm += " and BatchId = @BatchId";
			man.MainDevice.Execute(delComm, new { Mandant = man.Id, RueckmeldungId = rueckmeldungId, BatchId = batchId });
		}
	}

	/// <summary>
	/// Callback for the engine's hook lists. It returns true on every path that does not throw,
	/// including when the context or bag carries no feedback.
	/// </summary>
	public class GarritixHandler : IGarritixCallback
	{
		public bool Entry(IGarritixContext context)
		{
			try
			{
				switch (context.ListId)
				{
					case GarritixDefinitionManager.GarritixListId.PPS_RUECKMELDUNG_UPDATE:
						{
							var garritixContext = context as GarritixContextParameterBag;
							if (garritixContext == null)
								return true;

							if (!garritixContext.Bag.ExistParameter ("Rueckmeldung"))
								return true;

							var rm = garritixContext.Bag.ObjectValues["Rueckmeldung"] as Rueckmeldung;

							// Writes the cached user-field record, replacing the row for this
							// feedback and batch.
							RueckmeldungUserFieldsData.Save(garritixContext.Mandant, rm);
						}
						break;


					case GarritixDefinitionManager.GarritixListId.PPS_RUECKMELDUNG_LOESCHEN:
						{
							var garritixContext = context as GarritixContextParameterBag;
							if (garritixContext == null)
								return true;

							if (!garritixContext.Bag.ExistParameter("Rueckmeldung"))
								return true;

							var rm = garritixContext.Bag.ObjectValues["Rueckmeldung"] as Rueckmeldung;

							// The batch handle is always passed, so only the row of that batch is
							// deleted.
							RueckmeldungUserFieldsData.Delete(garritixContext.Mandant, rm.RueckmeldungsHandle, rm.BatchHandle);
						}
						break;


					default:
						break;
				}

				return true;
			}
			catch (Exception e)
			{
				throw;
			}
		}
	}

}
