/*
 * Clears, tags and fills the temporary print tables, whose rows belong to one connection through
 * their ConnID column. Every statement runs on the company's main device inside its transaction.
 */
using System;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Print.Data
{
    /// <summary>
    /// Zugriff auf die temporären Drucktabellen; die Zeilen einer Verbindung tragen deren ConnID.
    /// </summary>
    public static class PrintEngineData
    {
        public static void ClearPrintTableData(Mandant mandant, string tableName, int connectionId, string clause)
        {
            // The table name is written into the statement text rather than passed as a parameter.
            // The ConnID filter limits the delete to this connection's rows.
            var statement = $"DELETE FROM {tableName} WHERE ConnID = @ConnID";
            // The extra clause is joined with AND, so it can only narrow the delete; null or blank
            // deletes all of the connection's rows.
            if (!string.IsNullOrWhiteSpace(clause)) statement += " AND " + clause;
            mandant.MainDevice.Execute(statement, new { ConnID = connectionId });
        }

        public static void UpdatePrintTableData(Mandant mandant, string tableName, int connectionId, int infodruckId)
        {
            // This sets the same InfodruckID on every row of the connection in that table.
            mandant.MainDevice.Execute($"UPDATE {tableName} SET InfodruckID = @InfodruckID WHERE ConnID = @ConnID", new { ConnID = connectionId, InfodruckID = infodruckId });
        }

        public static void AddMainDataSet(Mandant mandant, int connectionId, int currentTableItemIndex, int infodruckId, DateTime infodruckDatum)
        {
            mandant.MainDevice.Execute("INSERT INTO tblPrintMain (ConnID, ID, InfodruckID, InfodruckDatum) VALUES (@ConnID, @ID, @InfodruckID, @InfodruckDatum)",
                new { ConnID = connectionId, ID = currentTableItemIndex, InfodruckID = infodruckId, InfodruckDatum = infodruckDatum });
        }
    }
}
