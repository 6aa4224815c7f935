/*
 * Runs the stored procedure that fills variant order quantities for one user and one location. It
 * runs once per distinct article number given, or once with NULL when none is given. A missing
 * user cancels before any database call. Errors from the calls become the cancel flag and message.
 */
using System;
using System.Data.SqlClient;
using System.Linq;
using Dapper;

using Renlarex.Core.Data;
using Renlarex.Core.Logging;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.Services;

using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

using belnetor.Sage100.Integration.Data;
using Renlarex.Framework.Data;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
  public class DispoArtikelStatBenutzerVariantenAuffuellen : MacroProcessBase
  {
    protected override string Name { get { return "DispoArtikelStatBenutzerVariantenAuffuellen"; } }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        char[] separator = new[] { ';' };
        string username = string.Empty;
        string standort = string.Empty;
        string artikelnummer = string.Empty;
        if (parameters.Any(p => p.Name == "_Benutzer")) username = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer")?.Value);
        // Quotes are removed before any splitting, so "\"L1\";\"L2\"" becomes L1;L2.
        if (parameters.Any(p => p.Name == "_Standort")) standort = ConversionHelper.ToString(parameters.TryGetItem("_Standort")?.Value.Replace("\"", ""));
        if (parameters.Any(p => p.Name == "_Artikelnummer")) artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer")?.Value.Replace("\"", ""));

        if (string.IsNullOrWhiteSpace(username))
        {
          cancel = true;
          cancelMessage = "Kein Benutzer!";
          return parameters;
        }

        // Only the first location is used: for L1;L2 that is L1. An empty or blank location
        // becomes "ohne".
        standort = standort.Split(separator).FirstOrDefault();
        if (string.IsNullOrWhiteSpace(standort)) standort = "ohne";

        string sql = "EXEC abaProcDisGetVariantenAuffuellenBestellmengen @Mandant, @Benutzer, @Standort";
        // Empty segments are dropped and duplicates removed, so "A1;;A1;B2" gives exactly two
        // runs, one for A1 and one for B2.
        var artikelnummerList = artikelnummer.Split(separator, StringSplitOptions.RemoveEmptyEntries).ToList().Distinct();
        if (artikelnummerList.Count() > 0)
        {
          sql += ", @Artikelnummer";
          // Each article gets its own EXEC, with @Artikelnummer appended as the fourth argument.
          artikelnummerList.ForEach(p => Mandant.MainDevice.Execute(sql, new { Mandant = Mandant.Id, Benutzer = username, Standort = standort, Artikelnummer = p }));
        }
        else
        {
          // Without articles, a literal NULL is passed as the fourth argument. The Artikelnummer
          // member of the anonymous object is then not referenced by the SQL text.
          sql += ", NULL";
            Mandant.MainDevice.Execute(sql, new { Mandant = Mandant.Id, Benutzer = username, Standort = standort, Artikelnummer = string.Empty });

        }
        cancel = false;
        cancelMessage = string.Empty;
        return parameters;
      }
      catch (Exception ex)
      {
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    protected override void Prepare()
    {
    }
  }
}
