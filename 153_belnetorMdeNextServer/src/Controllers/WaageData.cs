/*
 * Static data access for scales. The scale list and the machine-to-scale lookup run SQL through
 * Dapper, and scale objects come from WaageProviderFactory. GetWaageConfig combines these into the
 * WaageConfigDto that WaageController returns, and it may write a looked-up scale id back into the
 * caller's request.
 */
using Dapper;
using System.Data;
using belnetor.Waage;
using belnetor.Waage.Core;

namespace belnetor.MdeNext.Server.Controllers
{
	public class WaageData
	{

		public static int GetWaageId(IDbConnection conn, string mashineId)
		{
			// Picks the scale of the newest protocol entry, meaning the highest ProtokollId, for
			// the machine. QueryFirstOrDefault<int> yields 0 when the machine has no entries.
			var sql = $"select top 1 WaageId from abaWaageProtokoll where machineId = @mashineId order by ProtokollId desc";

			return conn.QueryFirstOrDefault<int>(sql, new { mashineId });
		}

		public static IEnumerable<dynamic> Get(IDbConnection conn, short manId)
		{
			var sql = $"select WaageId, Waage from abaWaage Where Mandant = @ManId";

			return conn.Query(sql, new { ManId = manId });
		}

		public static belnetor.Waage.Core.Waage GetWaage(IDbConnection conn, string user, short manId, int waageId)
		{
			var waage = belnetor.Waage.Core.WaageProviderFactory.GetWaage(user, conn, manId, waageId);

			return waage;
		}

		public static WaageConfigDto GetWaageConfig(IDbConnection conn, string user, short manId, WaageConfigRequest request)
		{
			if (request == null)
			{
				return null;
			}

			// A waageId of 0 means no scale was given, so it is resolved from machineId and stored
			// in the request, and the DTO then carries the resolved id. If that lookup also yields
			// 0, GetWaage is asked for id 0.
			if (request.waageId == 0)
			{
				request.waageId = GetWaageId(conn, request.machineId);
			}

			belnetor.Waage.Core.Waage waage = GetWaage(conn, user, manId, request.waageId);

			if (waage == null)
			{
				return null;
			}

			var waageConfig = new WaageConfigDto()
			{
				decimals = waage.Decimalstellen,
				massUnit = waage.Masseneinheit,
				maxWeight = waage.MaxGewicht,
				weightRequired = request.weightRequired,
				minWeightRequired = request.weightRequired,
				maxWeightRequired = request.weightRequired,
				waageId = request.waageId,
			};

			return waageConfig;
		}

	}

	public class WaageConfigDto
	{
		public decimal maxWeight;
		public string massUnit;
		public short decimals;
		public decimal weightRequired;
		public decimal minWeightRequired;
		public decimal maxWeightRequired;
		public int waageId;
	}

	public class WaageConfigRequest
	{
		public string connectionName;
		public string machineId;
		public int waageId;
		public string artikelnummer;
		public decimal weightRequired;
		public string massUnit;
	}
}
