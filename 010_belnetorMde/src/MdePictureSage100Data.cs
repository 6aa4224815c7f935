/*
 * Loads and inserts picture rows of abaMdeSage100Bilder. Each picture belongs to a Verursacher
 * identified by id, type and optionally a sub-id.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;

using Dapper;

using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.Mde
{
	public static class MdePictureSage100Data
	{
		public static IEnumerable<MdePictureSage100> Get(IDbConnection conn, IDbTransaction trans, short manId
			, int verursacherId, MdeBildVerursacherTyp verursacherTyp )
		{
			// Verursachertyp is stored as a number, so the enum is cast to short before binding.
			var sb = @"select * from abaMdeSage100Bilder with (readuncommitted) where Mandant = @Mandant and VerursacherId = @verursacherId and Verursachertyp = @VerursacherTyp";
			var items = conn.Query<MdePictureSage100>(sb, new
			{
				Mandant = manId,
				verursacherId = verursacherId,
				verursacherTyp = (short)verursacherTyp
			}, trans);

			return items;
		}

		/// <summary>
		/// Filters on VerursacherSubId in memory after loading all pictures of the Verursacher. The
		/// database query is therefore the same as in the overload without a sub-id.
		/// </summary>
		public static IEnumerable<MdePictureSage100> Get(IDbConnection conn, IDbTransaction trans, short manId
			, int verursacherId, int verursacherSubId, MdeBildVerursacherTyp verursacherTyp)
		{
			var pictures = Get(conn, trans, manId, verursacherId, verursacherTyp);
			return pictures.Where(b => b.VerursacherSubId == verursacherSubId);
		}

		public static void Insert(IDbConnection conn, IDbTransaction trans, List<MdePictureSage100> items)
		{
			var sql = SqlBuilder.GetSqlInsertString<MdePictureSage100>(conn, trans, "abaMdeSage100Bilder", null
				, identityColumn: "ID", useTransaction:false);

			// SCOPE_IDENTITY returns the identity generated by this statement's insert.
			// ExecuteScalar then writes it back into each item.Id, one round trip per item; an
			// empty list runs nothing.
			sql = sql + "; select SCOPE_IDENTITY();";

			foreach (var item in items)
				item.Id = conn.ExecuteScalar<int>(sql, item, trans);

		}
	}

}
