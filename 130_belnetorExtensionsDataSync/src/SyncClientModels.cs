/*
 * Holds the models for template-based table sync. SyncTableTemplateItem describes one table, its
 * join, filters and column list, and builds from them the SELECT that reads its rows. SyncRequest
 * carries the app identity, engine, table, clause, bookmark, mode and parameters for one table
 * request. IAppLocalDbInitializer creates a local database file from a source connection and such
 * a request.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;

namespace belnetor.Extensions.DataSync
{
  public class SyncTableTemplateItem
  {
    public int AppId { get; set; }

    public string TableName { get; set; }

    public string TableJoin { get; set; }

    public string FilterOffline { get; set; }

    public string FilterOnline { get; set; }

    public string UserFieldsClass { get; set; }

    public string EntityName { get; set; }

    public List<SyncTableColumnTemplateItem> Columns { get; set; }

    [SqlIgnoreProperty]
    public string Filter 
    { 
      get
      {
        // A leading "where" in any case is cut off and the rest is wrapped in parentheses, so
        // "WHERE a=1 or b=2" becomes "where ( a=1 or b=2)". Text without that prefix is returned
        // unchanged.
        if (String.IsNullOrWhiteSpace(FilterOffline))
          return null;
        else if (FilterOffline.ToLower().StartsWith("where"))
          return "where (" + FilterOffline.Substring(5) + ")";
        else
          return FilterOffline;
      }
    }

    [SqlIgnoreProperty]
    public string SelectStatement 
    {
      get
      {
        // Falls back to "select *" when no columns are listed or any column name starts with
        // "USER_" (case-sensitive). Otherwise the listed columns are bracketed, and they are
        // prefixed with the table name when a join is set. For table T with columns A and B and a
        // join, the result is "select T.[A],T.[B] from T <join> <filter>".
        if (!Columns.Any() || Columns.Any(c => c.ColumnName.StartsWith("USER_")))
          return "select * from " + TableName + " " + TableJoin + " " + Filter;
        else if (String.IsNullOrWhiteSpace(TableJoin))
        return "select " + string.Join(",", Columns.Select(c => "[" + c.ColumnName + "]")) + " from " + TableName + " " + TableJoin + " " + Filter;
        else
        return "select " + string.Join(",", Columns.Select(c => TableName + ".[" + c.ColumnName + "]")) + " from " + TableName + " " + TableJoin + " " + Filter;
      }
    }
  }

  public class SyncTableColumnTemplateItem
  {
    public int AppId { get; set; }

    public string TableName { get; set; }

    public string ColumnName { get; set; }
  }

  public class SyncRequest
  {
    public string AppName { get; set; }

    public string AppVersion { get; set; }

    public DatabaseEngine DatabaseEngine { get; set; }

    public string TableName { get; set; }

    public string TypeIdentifier { get; set; }

    public string Clause { get; set; }

    public long Bookmark { get; set; }

    public bool OnlineMode { get; set; }

    public Dictionary<string, object> RequestParameters { get; set; }

    public bool AddMandantParameter { get; set; }

    /// <summary>
    /// Creates the parameter dictionary if needed and adds "Mandant" only when no key already
    /// matches it, ignoring case.
    /// </summary>
    public void AddMandant(short manId)
    {
      if (RequestParameters == null)
        RequestParameters = new Dictionary<string, object>();
      if (RequestParameters.ContainsKey("Mandant"))
        return;
      if (RequestParameters.Keys.Any(k => k.ToLower() == "mandant"))
        return;
      RequestParameters.Add("Mandant", manId);
    }
  }

  public interface IAppLocalDbInitializer
  {
    void CreateLocalDbFile(string path, IDbConnection sourceConn, DataSync.SyncRequest request);
  }
}
