/*
 * Static helpers that run the stored procedures and updates behind the per-user article statistics
 * for disposition, all against the mandant's main device. PrepareData opens a session for a
 * connection and user unless one with pending changes exists. SaveToStammdaten writes that session
 * back through a procedure keyed the same way. The setters change supplier, price or quantity for
 * a single article variant.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Disposition.BusinessProcess
{
    /// <summary>
    /// <para>
    /// Repräsentiert den Art. statistik Benutzer DAO
    /// </para>
    /// </summary>
    public static class DisArtikelStatistikBenutzer
    {
        #region Public Static Methods

        public static void PrepareData(Mandant man, int connId, string username)
        {
            var param = new
            {
                manId = man.Id,
                connId,
                username
            };
            
            // A row with IstGeaendert = -1 for this connection and user marks unsaved edits; a
            // positive result keeps that data and skips starting a new session.
            const string CheckSql = "select top 1 Mandant from abaDisArtikelStatistikBenutzer Where Mandant = @manId and ConnId = @connId and Benutzer = @username and IstGeaendert = -1";
            var result = man.MainDevice.ExecuteScalar<short>(CheckSql, param, 0);
            if (result > 0)
                return;

            //Start Session
            const string SessionSql = "exec abaProcDisStartSession @manId, @connId, @username";
            man.MainDevice.Execute(SessionSql, param, null, 0);
        }

        public static void SaveToStammdaten(Mandant man, int connId, string username)
        {
            const string ProcSql = "exec abaProcDisUpdateStammdaten @manId, @connId, @username";
            man.MainDevice.Execute(ProcSql, new { manId = man.Id, connId, username});
        }

        public static void SetLieferantHauptlieferant(Mandant man, string artikelnummer, int auspraegungId, string standort, string lieferant)
        {
            const string ProcSql = "exec abaProcDisArtikelSetLieferantHauptlieferant @mandant, @artikel, @auspraegungId, @standort, @lieferant, @username";
            man.MainDevice.Execute(ProcSql, new {mandant = man.Id, artikel = artikelnummer, auspraegungId, standort, lieferant, username = man.Benutzer.Name}, null,0);
        }

        public static void SetLieferant(Mandant man, string artikelnummer, int auspraegungId, string standort, string lieferant)
        {
            const string ProcSql = "exec abaProcDisArtikelSetLieferant @mandant, @artikel, @auspraegungId, @standort, @lieferant, @username";
            man.MainDevice.Execute(ProcSql, new { mandant = man.Id, artikel = artikelnummer, auspraegungId, standort, lieferant, username = man.Benutzer.Name }, null, 0);
        }

        /// <summary>
        /// Writes the shared abaDisArtikelStatistik row for the article, variant and location, not
        /// a per-user row, so the price applies whichever user's session is open.
        /// </summary>
        public static void SetEinzelpreis(Mandant man, string artikelnummer, int auspraegungId, string standort, decimal einzelpreis)
        {
            const string ProcSql = "update abaDisArtikelStatistik Set EinzelpreisBasisME = @einzelpreis where Mandant = @mandant and Artikelnummer = @artikel and AuspraegungID = @auspraegungId and Standort = @standort";
            man.MainDevice.Execute(ProcSql, new { mandant = man.Id, artikel = artikelnummer, auspraegungId, standort, einzelpreis, username = man.Benutzer.Name }, null, 0);
        }

        /// <summary>
        /// Changes only the current user's row, matched by supplier instead of location; rows of
        /// other users keep their quantities.
        /// </summary>
        public static void SetDisponieren(Mandant man, string artikelnummer, int auspraegungId, string lieferant, decimal menge)
        {
            const string ProcSql = "UPDATE abaDisArtikelStatistikBenutzer SET Disponieren = @menge where mandant = @mandant AND  Artikelnummer = @artikel AND AuspraegungID = @auspraegungId AND Lieferant = @lieferant AND Benutzer = @username ";
            man.MainDevice.Execute(ProcSql, new { mandant = man.Id, menge, artikel = artikelnummer, auspraegungId, lieferant, username = man.Benutzer.Name });
        }

        
        #endregion
    }
}
