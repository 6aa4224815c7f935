/*
 * Reads "Sollbeleg" headers and positions from abaMdeBelege and abaMdeBelegePositionen through
 * Dapper, and locks or releases them per user. Every call runs on the caller's connection and
 * transaction. A lock is a comma-separated user list in InBearbeitung, with SperrStatus 1 while a
 * lock is set and 0 once the list is cleared. Releasing a header also clears that user's
 * positions. The two static monitor objects serialize lock and release calls only within this
 * process; across processes only the database transaction applies.
 */
using belnetor.Extensions.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
  public static class SollBelegData
  {
    #region Sollbeleg Get

    private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";
    

    /// <summary>
    /// Returns null when no header matches the four-part key. Positions are fetched with the
    /// header's MdeBelegkennzeichen, so the header must be loaded first. Each item that
    /// PositionenFlattern yields gets Parent set to this header.
    /// </summary>
    public static MdeBeleg Get(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
    {
      var ret = Extensions.Data.DapperIntegration.SelectByKey<MdeBeleg>(conn, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
      if (ret == null)
        return null;

      ret.Positionen = MdeBelegPositionenData.Get(conn, trans, manId, sessionId, machineId, mdeBelId, ret.MdeBelegkennzeichen).ToList();

      foreach (var item in ret.PositionenFlattern())
        item.Parent = ret;

      ret.Ladungstraeger = MdeBelegeLadungstraegerData.Get(conn, trans, manId, sessionId, machineId, mdeBelId).ToList();

      return ret;
    }

    #endregion

    #region Locking Sollbeleg

    /// <summary>
    /// Throws NotFoundException when the header row is missing, and a plain Exception when other
    /// users hold the lock. Example: InBearbeitung "u1, U2" and user "u2" gives the entries "u1"
    /// and "u2", which match, so the lock succeeds and the field becomes "u2".
    /// </summary>
    public static void LockBeleg(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, string user)
    {
      // Shares lockerBeleg with both header release methods, so a lock and a release of headers in
      // this process cannot interleave between their read and update.
      lock (lockerBeleg)
      {
        var sql = @"select Mandant, SessionId, MachineID, MdeBelID, SperrStatus, InBearbeitung from abaMdeBelege " +
            " where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId";

        var beleg = conn.QueryFirstOrDefault<MdeBeleg>(sql, new { manId, sessionId, machineId, mdeBelId }, trans) ?? throw new NotFoundException("Sollbeleg not found!");        

        // A lock is refused only when another user's name is in InBearbeitung; the check compares
        // the comma-separated entries trimmed and case-insensitive, so the same user may lock again. The whole list is
        // then replaced by this user alone, not appended.
        if (!string.IsNullOrWhiteSpace(beleg.InBearbeitung) && !beleg.InBearbeitung.Split(',').Select(x => x.Trim().ToLower()).Contains(user.ToLower()))
          throw new Exception($"Sollbeleg durch Benutzer {beleg.InBearbeitung} gesperrt!");

        beleg.InBearbeitung = user;
        beleg.SperrStatus = 1;

        sql = "update abaMdeBelege Set InBearbeitung = @InBearbeitung, SperrStatus = @SperrStatus" +
          " where Mandant = @Mandant and SessionId = @SessionID and MachineId = @MachineID and MdeBelId = @MdeBelID";
        // Dapper binds the update parameters by property name from the row just read, so the key
        // values come from the database rather than from the arguments.
        conn.Execute(sql, beleg, trans);
      }
    }

    /// <summary>
    /// Prueft, ob der angegebene Sollbeleg noch existiert
    /// </summary>
    /// <param name="conn"></param>
    /// <param name="trans"></param>
    /// <param name="manId"></param>
    /// <param name="sessionId"></param>
    /// <param name="machineId"></param>
    /// <param name="mdeBelId"></param>
    /// <returns></returns>
    public static bool IsSollBelegExist(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
    {
      // Only whether a row comes back is used; the lock columns are read but not inspected.
      var sql = @"select Mandant, SessionId, MachineID, MdeBelID, SperrStatus, InBearbeitung from abaMdeBelege " +
            " where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId";
      
      var beleg = conn.QueryFirstOrDefault<MdeBeleg>(sql, new { manId, sessionId, machineId, mdeBelId }, trans);
      var exists = false;
      if (beleg != null)
        exists = true;
      return exists;
    }

    /// <summary>
    /// Same acquire rule as LockBeleg, applied to one position. It uses its own monitor, so
    /// position locks do not wait on header lock or release calls.
    /// </summary>
    public static void LockBelegPosition(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, int mdeBelPosId, string user)
    {
      lock (lockerBelegPosition)
      {
        var sql = @"select Mandant, SessionId, MachineID, MdeBelID, MdeBelPosID, SperrStatus, InBearbeitung from abaMdeBelegePositionen " +
            " where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId and MdeBelPosID = @mdeBelPosId";

        var beleg = conn.QueryFirstOrDefault<MdeBelegPosition>(sql, new { manId, sessionId, machineId, mdeBelId, mdeBelPosId }, trans) ?? throw new NotFoundException("Sollbeleg not found!");

        if (!string.IsNullOrWhiteSpace(beleg.InBearbeitung) && !beleg.InBearbeitung.Split(',').Select(x => x.Trim().ToLower()).Contains(user.ToLower()))
          throw new Exception($"Sollbeleg durch Benutzer {beleg.InBearbeitung} gesperrt!");

        beleg.InBearbeitung = user;
        beleg.SperrStatus = 1;

        sql = "update abaMdeBelegePositionen Set InBearbeitung = @InBearbeitung, SperrStatus = @SperrStatus" +
          " where Mandant = @Mandant and SessionId = @SessionID and MachineId = @MachineID and MdeBelId = @MdeBelID and MdeBelPosID = @MdeBelPosID";
        conn.Execute(sql, beleg, trans);
      }
    }

    /// <summary>
    /// Removes the user from every header of this Mandant and kind that has a nonzero SperrStatus,
    /// is neither processed nor edited, and has IstSollbeleg = -1. It then clears that user's
    /// positions while still holding the monitor.
    /// </summary>
    public static void RelieseUnusedLockedSollbelege(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string user)
    {
      lock (lockerBeleg)
      {
        string sql = "select Mandant, SessionId, MachineID, MdeBelID, SperrStatus, InBearbeitung from abaMdeBelege " +
            " where Mandant = @manId and MdeBelegkennzeichen = @mdeBelegkennzeichen and isnull(SperrStatus, 0) != 0 and IstVerarbeitet = 0 and IstBearbeitet = 0 and IstSollbeleg = -1";
        // SQLite has no isnull function, so the same query is rewritten to use ifnull.
        if (conn.DBEngine()== Extensions.Data.DatabaseEngine.Sqlite)
          sql = sql.Replace("isnull(", "ifnull(");

        // The buffered flag materializes all rows before the loop, so the updates below run on the
        // same connection without an open reader.
        var current = conn.Query<MdeBeleg>(sql, new { manId, mdeBelegkennzeichen }, trans, true);
        foreach (var beleg in current)
        {
          if (!string.IsNullOrWhiteSpace(beleg.InBearbeitung))
          {
            // Empty entries are dropped, but entries are not trimmed, and Remove is an exact,
            // case-sensitive match on the first occurrence. Example: "u1,u2" with user "u2" leaves
            // "u1" and SperrStatus 1. "u2" alone gives null and 0, while " u2" stays as it is.
            var lockList = beleg.InBearbeitung.Split(',').Where(i => i != string.Empty).ToList();
            lockList.Remove(user);
            beleg.InBearbeitung = lockList.Any() ? string.Join(",", lockList.ToArray()) : null;
            beleg.SperrStatus = (short)(lockList.Any() ? 1 : 0);

            sql = "update abaMdeBelege Set InBearbeitung = @InBearbeitung, SperrStatus = @SperrStatus" +


                          " where Mandant = @Mandant and SessionId = @SessionID and MachineId = @MachineID and MdeBelId = @MdeBelID";
            conn.Execute(sql, beleg, trans);
          }
        }

        // The position release matches only positions whose InBearbeitung equals the user exactly.
        // A position listing several users is left untouched.
        RelieseUnusedLockedSollbelegePositionen(conn, trans, manId, mdeBelegkennzeichen, user);
      }
    }

    /// <summary>
    /// Throws when the header is missing. Otherwise it removes the user by the same rule as
    /// RelieseUnusedLockedSollbelege. The positions are released even when the header carried no
    /// lock entries.
    /// </summary>
    public static void RealieseLockedBeleg(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, string user)
    {
      lock (lockerBeleg)
      {
        var sql = @"select Mandant, SessionId, MachineID, MdeBelID, SperrStatus, InBearbeitung from abaMdeBelege " +
            " where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId";

        var beleg = conn.QueryFirstOrDefault<MdeBeleg>(sql, new { manId, sessionId, machineId, mdeBelId }, trans) ?? throw new NotFoundException("Sollbelegposition not found!");
      

        if (!string.IsNullOrWhiteSpace(beleg.InBearbeitung))
        {
          var lockList = beleg.InBearbeitung.Split(',').Where(i => i != string.Empty).ToList();
          lockList.Remove(user);
          beleg.InBearbeitung = lockList.Any() ? string.Join(",", lockList.ToArray()) : null;
          beleg.SperrStatus = (short)(lockList.Any() ? 1 : 0);

          sql = "update abaMdeBelege Set InBearbeitung = @InBearbeitung, SperrStatus = @SperrStatus" +

                        " where Mandant = @Mandant and SessionId = @SessionID and MachineId = @MachineID and MdeBelId = @MdeBelID";
          conn.Execute(sql, beleg, trans);
        }

        RelieseLockedBelegPositionen(conn, trans, manId, sessionId, machineId, mdeBelId, user);
      }
    }

    public static void RelieseUnusedLockedSollbelegePositionen(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string user)
    {
      // Uses the UPDATE ... FROM ... INNER JOIN form, joining on all four key columns. The header
      // filters match the select in RelieseUnusedLockedSollbelege, except that SperrStatus is not
      // checked here.
      var sql = "update abaMdeBelegePositionen Set InBearbeitung = null, SperrStatus = 0 from abaMdeBelegePositionen inner join abaMdeBelege on abaMdeBelege.Mandant = abaMdeBelegePositionen.Mandant and abaMdeBelege.MachineId = abaMdeBelegePositionen.MachineId " +
          " and abaMdeBelege.SessionId = abaMdeBelegePositionen.SessionId and abaMdeBelege.MdeBelId = abaMdeBelegePositionen.MdeBelId where abaMdeBelege.Mandant = @manId and abaMdeBelege.MdeBelegkennzeichen = @mdeBelegkennzeichen and abaMdeBelegePositionen.InBearbeitung = @user " +
          " and abaMdeBelege.IstSollbeleg = -1 and abaMdeBelege.IstVerarbeitet = 0 and abaMdeBelege.IstBearbeitet = 0 ";
      conn.Execute(sql, new { manId, mdeBelegkennzeichen, user }, trans);
    }

    public static void RelieseLockedBelegPositionen(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, string user)
    {
      // Clears every position of one header held by exactly this user. It takes no monitor, so it
      // relies on its callers or on the transaction.
      var sql = "update abaMdeBelegePositionen Set InBearbeitung = null, SperrStatus = 0 where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId and InBearbeitung = @user";
      conn.Execute(sql, new { manId, sessionId, machineId, mdeBelId, user }, trans);
    }

    public static void RelieseLockedBelegPosition(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId, int mdeBelPosId, string user)
    {
      // Same exact-match release as above, narrowed to one MdeBelPosID.
      var sql = "update abaMdeBelegePositionen Set InBearbeitung = null, SperrStatus = 0 where Mandant = @manId and SessionId = @sessionId and MachineId = @machineId and MdeBelId = @mdeBelId " +
          " and MdeBelPosID = @mdeBelPosId and InBearbeitung = @user";
      conn.Execute(sql, new { manId, sessionId, machineId, mdeBelId, mdeBelPosId, user }, trans);
    }

    #endregion

    /// <summary>
    /// The Belegart row found by Kennzeichen supplies SollbelegView, the view that is queried. A
    /// blank view name raises ArgumentException before any query runs.
    /// </summary>
    public static IEnumerable<MdeBelegListItem> GetSollBelegeHeaders(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string user)
    {
      var art = Extensions.Data.DapperIntegration.SelectByKey<MdeBelegartenItem>(conn, new Dictionary<string, object>
      {
        { "Kennzeichen", mdeBelegkennzeichen }

      }, trans);      

      if (string.IsNullOrWhiteSpace(art.SollbelegView))
        throw new ArgumentException($"MdeBelegart: '{mdeBelegkennzeichen}'. Kein Sollbelege Datenherkunft definiert.");

      var sql = "select * from " + art.SollbelegView  + " where Mandant = @manId  and (InBearbeitung IS NULL OR " +
                "replace(InBearbeitung, '\\', '') like '%' + replace(@user, '\\', '') + '%') and MdeBelegkennzeichen = @mdeBelegkennzeichen";

      var collection = conn.Query<MdeBelegListItem>(sql, new { manId, user, mdeBelegkennzeichen }, trans, true);
      return collection.Where(a => string.IsNullOrEmpty(a.InBearbeitung) || a.InBearbeitung.Split(',').Select(x => x.Trim().ToLower()).Contains(user.ToLower()));
    }

    public static IEnumerable<MdeBelegPosition> GetSollBelegPositionsStatus(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
    {
      // On SQL Server the readuncommitted hint reads without waiting on other transactions' locks,
      // so it may see uncommitted progress. SQLite does not accept the hint, so it is stripped
      // below.
      var sql = "select MdeBelPosID, InBearbeitung, SperrStatus, MengeVerarbeitet, BearbeitetVon from abaMdeBelegePositionen with (readuncommitted) where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

      if (conn.DBEngine()== Extensions.Data.DatabaseEngine.Sqlite)
        sql = sql.Replace("with (readuncommitted)", "");

      var collection = conn.Query<MdeBelegPosition>(sql, new { Mandant = manId, SessionID = sessionId, MachineId = machineId, MdeBelId = mdeBelId }, trans, true);
      return collection;
    }


    /// <summary>
    /// Held by LockBeleg, RelieseUnusedLockedSollbelege and RealieseLockedBeleg.
    /// lockerBelegPosition is held only by LockBelegPosition.
    /// </summary>
    private static readonly object lockerBeleg = new object();
    private static readonly object lockerBelegPosition = new object();
  }
}
