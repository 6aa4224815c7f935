/*
 * Builds parameterised SQL lookups that choose print settings from configuration tables by taking
 * the most specific matching row. DruckerByDruckerKonfigOL runs its query at once and returns a
 * printer name or an empty string. ReadDruckGrundlagen only prepares and logs a command for copy
 * counts, printer, shipping method and export settings, and leaves executing and reading it to its
 * caller. Both rely on wildcard values in the tables ('*', 0 or '-1') and on descending sort order
 * to rank concrete matches above wildcards.
 */
namespace belnetor.OfficeLine.Integration.Print
{
    #region Using Directives

    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using System.Text;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Data;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Wawi.BelegEngine;

    #endregion

    #region Public Classes

    /// <summary>
    /// Klasse für die Mehrzahl der Funktionen.
    /// </summary>
    public class BasicFunctions
    {
        /// <summary>
        /// Erfassungsart, bei der zusätzlich nach Versandart gefiltert wird.
        /// </summary>
        private const int ErfassungsartAuftrag = 4000;

        #region Public Methods

         /// <summary>
         /// Returns the printer configured for a report, matched by client, user and computer, with
         /// 0 or '*' accepted as fallbacks. An empty string means no row matched, and any database
         /// error reaches the caller.
         /// </summary>
         public static string DruckerByDruckerKonfigOL(Mandant man,string user,string computername, string report)
        {
            // Drucker anhand Seite - Benutzer - Computer:
            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT TOP 1 Drucker FROM USysPrinters WITH (ReadUnCommitted)");
            sql.Append(" WHERE Bericht = @Bericht");
            sql.Append("  AND (Mandant = @Mandant OR Mandant = 0)");
            sql.Append("  AND (UserName = @UserName OR UserName = '*')");
            sql.Append("  AND (ComputerName = @ComputerName OR ComputerName = '*')");
            // Descending order ranks a named user above '*', then a named computer above '*', then
            // a positive client id above 0. So a row that names the user but allows any computer
            // outranks one that names the computer but allows any user, and TOP 1 keeps only that
            // winner.
            sql.Append(" ORDER BY UserName DESC");
            sql.Append(", ComputerName DESC");
            sql.Append(", Mandant DESC");
            IGenericCommand commDrucker = ((GenericDevice)man.MainDevice).GenericConnection.CreateSqlStringCommand(sql.ToString(), true);
            commDrucker.AppendInParameter("Bericht", Type.GetType("string"), report);
            commDrucker.AppendInParameter("Mandant", Type.GetType("short"), man.Id);
            commDrucker.AppendInParameter("UserName", Type.GetType("string"), user);
            commDrucker.AppendInParameter("ComputerName", Type.GetType("string"), computername);
            try
            {
                using (var genReader = commDrucker.ExecuteReader())
                {
                    // Only the first row is read; a result with no rows falls through to the
                    // empty-string return after the reader is disposed.
                    if (genReader.Read())
                    {
                        return genReader.GetString("Drucker");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return string.Empty;
        }

        /// <summary>
        /// Liest SteuerungsKennzeichen, Anzahl der Originale und Kopien und Drucker
        /// </summary>
        /// <param name="Man">CurrentMandant</param>
        /// <param name="Beleg">Beleg</param> 
        /// <param name="Druckbeleg">Druckbeleg</param>
        public static IGenericCommand ReadDruckGrundlagen(Mandant Man, Beleg Beleg, int Druckbeleg)
        {   

            // The command is returned unexecuted, so the caller owns executing it and disposing
            // any reader. Without TOP, every matching row comes back, best match first.
            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT AnzahlKopien, AnzahlOriginale, Drucker, Versandart, Dateiname, ExportPfad, ExportDateiformat");
            sql.Append(" FROM abaErwDrucksteuerungGrundlagen WITH (ReadUnCommitted)");
            sql.Append(" WHERE Mandant = @Mandant");
            sql.Append(" AND Kto IN (@A0Konto, '*')");
            sql.Append(" AND Druckbeleg IN (@Druckbeleg, '-1')");
            // If the account has no group, or no ELBELORKontokorrent row exists, ISNULL falls back to
            // '*'. Then only wildcard group rows match.
            sql.Append(" AND Kundengruppe IN (ISNULL((SELECT Gruppe FROM ELBELORKontokorrent WITH (ReadUnCommitted)");
            sql.Append(" WHERE ELBELORKontokorrent.Mandant = @Mandant");
            // The scalar subquery must yield at most one group per client and account, otherwise
            // executing the command fails.
            sql.Append(" AND ELBELORKontokorrent.Kto = @A0Konto), '*'), '*')");
            sql.Append("  AND Belegkennzeichen IN (@Kennzeichen,'*')");
            sql.Append("  AND Typ = @Erfassungsart");
            // Only capture type 4000 also filters by shipping method. For other types the
            // Versandart parameter is still bound below, but the SQL does not reference it.
            if ((int)Beleg.Erfassungsart == ErfassungsartAuftrag)
            {
                sql.Append("  AND Versandart IN (@Versandart,'*')");
            }
            // Ranking goes account, then customer group, then document marker, then print
            // document, each descending so a concrete value precedes its wildcard. Versandart
            // plays no part in the ranking.
            sql.Append(" ORDER BY Kto DESC");
            sql.Append(", Kundengruppe DESC");
            sql.Append(", Belegkennzeichen DESC");
            sql.Append(", Druckbeleg DESC");
            IGenericCommand commGrundlage = ((GenericDevice)Man.MainDevice).GenericConnection.CreateSqlStringCommand(sql.ToString(), true);
            commGrundlage.AppendInParameter("Mandant", Type.GetType("short"), Man.Id);
            commGrundlage.AppendInParameter("Erfassungsart", Type.GetType("short"), Convert.ToInt16(Beleg.Erfassungsart));
            commGrundlage.AppendInParameter("A0Konto", Type.GetType("string"), Beleg.A0Konto);
            commGrundlage.AppendInParameter("Kennzeichen", Type.GetType("string"), Beleg.Kennzeichen);
            commGrundlage.AppendInParameter("Druckbeleg", Type.GetType("string"), Druckbeleg);
            commGrundlage.AppendInParameter("Versandart", Type.GetType("string"), ConversionHelper.ToString(Beleg.Versand));
            // The generated SQL text is written to the trace log before the command is handed
            // back.
            Tools.TraceLog().Information($"Readgrundlagen SQL-Command {commGrundlage.DynamicSql} ");
            return commGrundlage;
        }

        #endregion
    }
    #endregion
}
