/*
 * Loads a target document together with its positions and load carriers, and manages edit locks on
 * documents and their positions. A lock is a comma-separated list of user names in InBearbeitung
 * plus a nonzero SperrStatus. Locking first checks that the current list names the user and throws
 * otherwise. Releasing a document lock removes the user from the list and then clears that user's
 * position locks. Two static lock objects make each read, check and write sequence run one at a
 * time within this process, while the caller's transaction carries the database work.
 */
using belnetor.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{
	public static class SollBelegData
	{
		private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";
		/// <summary>
		/// LockBeleg, RelieseUnusedLockedSollbelege and RealieseLockedBeleg all take this object,
		/// so their document read-modify-write steps cannot interleave within one process. It does
		/// not coordinate other processes.
		/// </summary>
		private static readonly object lockerBeleg = new object();
		/// <summary>
		/// Only LockBelegPosition takes this object.
		/// </summary>
		private static readonly object lockerBelegPosition = new object();

		private static long GetNextMdeBelId()
		{
			return DateTime.Now.ToLongStamp();
		}
		/// <summary>
		/// Returns null when the header row is missing. Otherwise it attaches the positions, loaded
		/// with the document's code, and its load carriers.
		/// </summary>
		public static MdeBeleg Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
		{
			var query = "select * from abaMdeBelege where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";
			var result = conn.QueryWithUserFieldsFirstOrDefault<MdeBeleg>(query, new { Mandant = manId, sessionId, machineId, mdeBelId }, trans);
			if (result == null)
				return null;

			result.Positionen = MdeBelegPositionenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, result.MdeBelegkennzeichen).ToList();
			// Each position from PositionenFlattern gets its Parent back-reference set to the
			// loaded document.
			foreach (var pos in result.PositionenFlattern())
				pos.Parent = result;
			result.Ladungstraeger = MdeBelegeLadungstraegerData.Get(conn, trans, manId, sessionId, machineId, mdeBelId).ToList();

			return result;
		}
		public static void LockBeleg(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, string user)
		{
			lock (lockerBeleg)
			{
				var query = "select Mandant, SessionId, MachineID, MdeBelID, SperrStatus, InBearbeitung from abaMdeBelege " +
					" where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId";
				// The document must exist, and a missing row throws KeyNotFoundException.
				var mdeBeleg = conn.QueryFirstOrDefault<MdeBeleg>(query, new { manId, sessionId, machineId, mdeBelId }, trans) ?? throw new KeyNotFoundException("Sollbeleg nicht gefunden.");
				// Any existing lock text that does not list the user's name, ignoring case,
				// counts as someone else's lock.
				if (!string.IsNullOrWhiteSpace(mdeBeleg.InBearbeitung) && !mdeBeleg.InBearbeitung.Split(',').Select(x => x.Trim().ToLower()).Contains(user.ToLower()))
					throw new ReadOnlyException($"Sollbeleg durch Benutzer {mdeBeleg.InBearbeitung} gesperrt.");
				// The lock text is overwritten with this user alone. A listed user who locks a
				// document held as "u1,u2" leaves it as "u2".
				mdeBeleg.InBearbeitung = user;
				mdeBeleg.SperrStatus = 1;
				query = "update abaMdeBelege Set InBearbeitung = @InBearbeitung, SperrStatus = @SperrStatus where Mandant = @Mandant and SessionId = @SessionId and MachineId = @MachineId and MdeBelId = @MdeBelId";
				// The update takes its key and new values from the loaded object's properties,
				// which is why the select fetches the four key columns.
				conn.Execute(query, mdeBeleg, trans);
			}
		}
		/// <summary>
		/// Reads the lock columns but only reports whether the keyed row exists.
		/// </summary>
		public static bool IsSollBelegExist(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
		{
			var query = "select Mandant, SessionId, MachineID, MdeBelID, SperrStatus, InBearbeitung from abaMdeBelege " +
				" where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId";
			var mdeBeleg = conn.QueryFirstOrDefault<MdeBeleg>(query, new { manId, sessionId, machineId, mdeBelId }, trans);
			var result = false;

			if (mdeBeleg != null)
				result = true;
			return result;
		}
		public static void LockBelegPosition(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, int mdeBelPosId, string user)
		{
			lock (lockerBelegPosition)
			{
				var query = "select Mandant, SessionId, MachineID, MdeBelID, MdeBelPosID, SperrStatus, InBearbeitung from abaMdeBelegePositionen " +
					" where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId and MdeBelPosID = @mdeBelPosID";
				var mdeBelegPosition = conn.QueryFirstOrDefault<MdeBelegPosition>(query, new { manId, sessionId, machineId, mdeBelId, mdeBelPosId }, trans) ?? throw new KeyNotFoundException("Position nicht gefunden.");
				// Uses the same rule as LockBeleg. A lock text that is blank or lists the user,
				// ignoring case and spaces, lets the lock proceed.
				if (!string.IsNullOrWhiteSpace(mdeBelegPosition.InBearbeitung) && !mdeBelegPosition.InBearbeitung.Split(',').Select(x => x.Trim().ToLower()).Contains(user.ToLower()))
					throw new ReadOnlyException($"Position durch Benutzer {mdeBelegPosition.InBearbeitung} gesperrt.");
				mdeBelegPosition.InBearbeitung = user;
				mdeBelegPosition.SperrStatus = 1;
				query = "update abaMdeBelegePositionen Set InBearbeitung = @InBearbeitung, SperrStatus = @SperrStatus where Mandant = @Mandant and SessionId = @SessionId and MachineId = @MachineId and MdeBelId = @MdeBelId and MdeBelPosID = @mdeBelPosId";
				conn.Execute(query, mdeBelegPosition, trans);
			}
		}
		/// <summary>
		/// Removes the user from every locked, open target document of the given code, meaning
		/// unprocessed and unedited rows with IstSollbeleg -1. It then clears that user's position
		/// locks for the same code.
		/// </summary>
		public static void RelieseUnusedLockedSollbelege(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string user)
		{
			lock (lockerBeleg)
			{
				const string selectClause = "Mandant, SessionId, MachineID, MdeBelID, SperrStatus, InBearbeitung";
				// A NULL SperrStatus counts as 0 here, so such rows are not selected.
				var selectQuery = $@"select {selectClause} from abaMdeBelege " +
					$" where Mandant = @manId and MdeBelegkennzeichen = @mdeBelegkennzeichen and isnull(SperrStatus, 0) != 0 and IstVerarbeitet = 0 and IstBearbeitet = 0 and IstSollbeleg = -1";
				if (conn.DBEngine() == DatabaseEngine.SQLite)
				{
					selectQuery = selectQuery.Replace("isnull(", "ifnull(");
				}
				var result = conn.Query<MdeBeleg>(selectQuery, new { manId, mdeBelegkennzeichen }, trans);
				foreach (var item in result)
				{
					if (!string.IsNullOrWhiteSpace(item.InBearbeitung))
					{
						// Empty entries are dropped. Remove deletes only the first entry that
						// equals the user exactly, case-sensitive and untrimmed. "u1,u2" without
						// "u2" becomes "u1" with SperrStatus 1, and "u2" alone becomes NULL with
						// 0.
						var _users = item.InBearbeitung.Split(',').Where(i => i != string.Empty).ToList();
						_users.Remove(user);
						item.InBearbeitung = _users.Any() ? string.Join(",", _users.ToArray()) : null;
						item.SperrStatus = (short)(_users.Any() ? 1 : 0);
						var updateSet = "InBearbeitung = @InBearbeitung, SperrStatus = @SperrStatus";
						var updateQuery = $@"update abaMdeBelege Set {updateSet} where Mandant = @Mandant and SessionId = @SessionId and MachineId = @MachineId and MdeBelId = @MdeBelId";
						// The row is rewritten even when the user was not in the list, which
						// normalizes the list and recomputes SperrStatus.
						conn.Execute(updateQuery, item, trans);
					}
				}
				// Positions are released inside the same document lock, after every document row
				// has been updated.
				RelieseUnusedLockedSollbelegePositionen(conn, trans, manId, mdeBelegkennzeichen, user);
			}
		}
		/// <summary>
		/// Releases one document for the user and throws when it is missing. The list rule matches
		/// RelieseUnusedLockedSollbelege, and the document's positions held by the user are cleared
		/// afterwards.
		/// </summary>
		public static void RealieseLockedBeleg(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, string user)
		{
			lock (lockerBeleg)
			{
				var selectQuery = "select Mandant, SessionId, MachineID, MdeBelID, SperrStatus, InBearbeitung from abaMdeBelege " +
					" where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId";
				var mdeBeleg = conn.QueryFirstOrDefault<MdeBeleg>(selectQuery, new { manId, sessionId, machineId, mdeBelId }, trans) ?? throw new KeyNotFoundException("Sollbeleg nicht gefunden");
				if (!string.IsNullOrWhiteSpace(mdeBeleg.InBearbeitung))
				{
					var _users = mdeBeleg.InBearbeitung.Split(',').Where(i => i != string.Empty).ToList();
					_users.Remove(user);
					mdeBeleg.InBearbeitung = _users.Any() ? string.Join(",", _users.ToArray()) : null;
					mdeBeleg.SperrStatus = (short)(_users.Any() ? 1 : 0); 
					var query = "update abaMdeBelege Set InBearbeitung = @InBearbeitung, SperrStatus = @SperrStatus where Mandant = @Mandant and SessionId = @SessionId and MachineId = @MachineId and MdeBelId = @MdeBelId";
					conn.Execute(query, mdeBeleg, trans);
				}
				RelieseLockedBelegPositionen(conn, trans, manId, sessionId, machineId, mdeBelId, user);
			}
		}
		public static void RelieseUnusedLockedSollbelegePositionen(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string user)
		{
			// Clears only positions whose InBearbeitung equals the user exactly. A position shared
			// as "u1,u2" stays locked. Only positions of open target documents with the given code
			// are touched.
			var updateClause = "update abaMdeBelegePositionen Set InBearbeitung = null, SperrStatus = 0 from abaMdeBelegePositionen " +
					"inner join abaMdeBelege on abaMdeBelege.Mandant = abaMdeBelegePositionen.Mandant and abaMdeBelege.MachineId = abaMdeBelegePositionen.MachineId " +
					" and abaMdeBelege.SessionId = abaMdeBelegePositionen.SessionId and abaMdeBelege.MdeBelId = abaMdeBelegePositionen.MdeBelId " +
					"where abaMdeBelege.Mandant = @manId and abaMdeBelege.MdeBelegkennzeichen = @mdeBelegkennzeichen and abaMdeBelegePositionen.InBearbeitung = @user " +
					" and abaMdeBelege.IstSollbeleg = -1 and abaMdeBelege.IstVerarbeitet = 0 and abaMdeBelege.IstBearbeitet = 0 ";
			conn.Execute(updateClause, new { manId, mdeBelegkennzeichen, user }, trans);
		}
		/// <summary>
		/// Clears every position of one document whose lock text is exactly this user.
		/// </summary>
		public static void RelieseLockedBelegPositionen(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, string user)
		{
			var updateClause = "Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId";
			updateClause = "update abaMdeBelegePositionen Set InBearbeitung = null, SperrStatus = 0 " +
					"where " + updateClause + " and InBearbeitung = @user";
			conn.Execute(updateClause, new { manId, sessionId, machineId, mdeBelId, user }, trans);
		}
		/// <summary>
		/// Clears one position, but only when its lock text is exactly this user.
		/// </summary>
		public static void RelieseLockedBelegPosition(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, int mdeBelPosId, string user)
		{
			var updateClause = "Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId  and MdeBelPosID = @mdeBelPosId";
			updateClause = "update abaMdeBelegePositionen Set InBearbeitung = null, SperrStatus = 0 " +
					"where " + updateClause + " and InBearbeitung = @user";
			conn.Execute(updateClause, new { manId, sessionId, machineId, mdeBelId, mdeBelPosId, user }, trans);
		}

		/// <summary>
		/// Like MdeBelegeListData.GetSollBelegeHeaders but with no Standort filter, ordering or
		/// SQLite handling. Backslashes are removed only inside the SQL LIKE, and the in-memory
		/// check compares the lock entries and the user unchanged.
		/// </summary>
		public static IEnumerable<MdeBelegListItem> GetSollBelegeHeaders(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string user)
		{
			var mdeBelegart = conn.SelectFirstOrDefault<MdeBelegartenItem>(trans,
				"Kennzeichen = @Kennzeichen", new { Kennzeichen = mdeBelegkennzeichen }) ?? throw new ArgumentException($"Failed to initalize MdeBelegart: '{mdeBelegkennzeichen}'");

			if (string.IsNullOrWhiteSpace(mdeBelegart.SollbelegView))
				throw new ArgumentException($"MdeBelegart: '{mdeBelegkennzeichen}'. Kein Sollbelege Datenherkunft definiert.");
			
			var query = $@"select * from {mdeBelegart.SollbelegView} where Mandant = @manId  and (InBearbeitung IS NULL OR replace(InBearbeitung, '\', '') like '%' + replace(@user, '\', '') + '%') and MdeBelegkennzeichen = @mdeBelegkennzeichen";
			var result = conn.Query<MdeBelegListItem>(query, new { manId, user, mdeBelegkennzeichen }, trans);

			return result.Where(a => string.IsNullOrEmpty(a.InBearbeitung) ||
									 a.InBearbeitung.Split(',').Select(x => x.Trim().ToLower()).Contains(user.ToLower()));
		}
		/// <summary>
		/// Returns the lock and progress columns of every position of one document, without scanned
		/// entries.
		/// </summary>
		public static IEnumerable<MdeBelegPosition> GetSollBelegPositionsStatus(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
		{
			var query = $@"select MdeBelPosID, InBearbeitung, SperrStatus, MengeVerarbeitet, BearbeitetVon from abaMdeBelegePositionen with (readuncommitted) where {_clause}";
			if(conn.DBEngine() == DatabaseEngine.SQLite)
			{
				query = query.Replace("with (readuncommitted)", ""); 
			}
			return conn.Query<MdeBelegPosition>(query, new { Mandant = manId, sessionId, machineId, mdeBelId }, trans);
		}
		public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBeleg mdeBeleg)
        {
        }
	}
}
