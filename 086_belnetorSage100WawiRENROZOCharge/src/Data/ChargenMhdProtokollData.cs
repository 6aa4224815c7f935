/*
 * Sets a new comment and editor on a log row in dalnoViaMHDProtokoll for one client, article,
 * variant and batch. It first takes the highest AenderungsID among the matching rows and then
 * updates only the row with that id. Any exception is written to TraceLog and rethrown to the
 * caller.
 */
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Logging;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    /// <summary>
    /// Writes comments on expiry-date changes of a batch into the log table dalnoViaMHDProtokoll.
    /// </summary>
    public static class ChargenMhdProtokollData
    {
        public static void ChargenVerfallsdatumAendernProtollieren(Mandant man, string artikelnummer, int auspraegungId, string charge, string kommentarNeu, string benutzer)
        {
            try
            {
                // The Max lookup and the UPDATE share this condition, so both act on the same
                // rows; its parameter names must match the ones appended to each command.
                string where = @"Mandant = @Mandant 
                AND Artikelnummer = @Artikelnummer 
                AND AuspraegungID = @AuspraegungID 
                AND Charge = @Charge";
                var cmdSelect = man.MainDevice.GenericConnection.CreateSqlStringCommand(where);
                cmdSelect.AppendInParameter("Mandant", typeof(short), man.Id);
                cmdSelect.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
                cmdSelect.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
                cmdSelect.AppendInParameter("Charge", typeof(string), charge);
                // The UPDATE below filters on this value, so older entries for the same batch keep
                // their comment.
                var aenderungsId = (int)man.MainDevice.GenericConnection.Lookup.Max("AenderungsID", "dalnoViaMHDProtokoll", cmdSelect.DynamicSql);

                var sql = @"UPDATE dalnoViaMHDProtokoll 
                SET Kommentar = @Kommentar 
                , Bearbeiter = @Bearbeiter
                WHERE " + where + @"
                AND AenderungsID = @AenderungsID";
                var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql);
                cmd.AppendInParameter("Kommentar", typeof(string), kommentarNeu);
                cmd.AppendInParameter("Bearbeiter", typeof(string), benutzer);
                // The UPDATE is a separate command, so the key parameters must be added to it
                // again.
                cmd.AppendInParameter("Mandant", typeof(short), man.Id);
                cmd.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
                cmd.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
                cmd.AppendInParameter("Charge", typeof(string), charge);
                cmd.AppendInParameter("AenderungsID", typeof(int), aenderungsId);
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // A bare throw keeps the original stack trace after logging.
                throw;
            }
        }
    }
}
