using System;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
  /// <summary>
  /// Selection of finished production orders within optional ID and end-date ranges.
  /// </summary>
  public static class FaBelegeData
  {
    /// <summary>
    /// Gibt alle Fertigungsaufträge zurück, bei denen die PelriRo-Übergabe möglich ist
    /// </summary>
    /// <param name="man"> aktuelle Mandant</param>
    /// <param name="belIdVon">ID des Belegs, der im Belegkennzeichen angegeben ist.</param>
    /// <param name="belIdBis">ID des Belegs, der im Belegkennzeichen angegeben ist.</param>
    /// <param name="istEndterminVon">Datum FA-Ende von</param>
    /// <param name="istEndterminBis">Datum FA-Ende bis</param>
    /// <returns>Liste mit Fertigungsaufträgen</returns>
    public static IEnumerable<int> GetFaBelegePelriroUebergabe(Mandant man, int belIdVon, int belIdBis, DateTime istEndterminVon,
      DateTime istEndterminBis)
    {
      // Only orders with IstBeendet = -1 are returned; a NULL flag is treated as 0 and excluded.
      string sql = @"SELECT BelId FROM ELBELORPpsFaBelege WITH (ReadUnCommitted) WHERE ELBELORPpsFaBelege.Mandant = @Mandant AND ISNULL(ELBELORPpsFaBelege.IstBeendet, 0) = -1";

      // A bound of zero or less means no limit, so each bound is added to the filter only when it
      // is positive.
      if (belIdVon > 0)
      {
        sql += " AND ELBELORPpsFaBelege.BelID >= @belIdVon";
      }
      if (belIdBis > 0)
      {
        sql += " AND ELBELORPpsFaBelege.BelID <= @belIdBis";
      }
      // Invalid dates, such as a default DateTime, leave that side of the end-date range open.
      if (DateTimeHelper.IsValidDate(istEndterminVon))
      {
        sql += " AND ELBELORPpsFaBelege.Istendtermin >= @istEndterminVon";
      }
      if (DateTimeHelper.IsValidDate(istEndterminBis))
      {
        sql += " AND ELBELORPpsFaBelege.Istendtermin <= @istEndterminBis";
      }

      // All parameters are always passed; Dapper binds only those the assembled SQL references.
      return man.MainDevice.Query<int>(sql, new { Mandant = man.Id, belIdVon, belIdBis, istEndterminVon, istEndterminBis });
    }
  }
}
