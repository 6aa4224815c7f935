// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.Inventur: the inventory engine of a count date.
// It writes the correction log of the count lists (KHKIVBelegeKorrekturen) and fills new count-list lines with the
// stock rows they count: the receipt rows of a withdrawal method (KHKIVBelegePositionenZugaenge) and, for batch or
// serial-number articles, the bin's batches and serial numbers with their book quantity and nothing counted yet.
using System;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class Inventur
    {
        private Mandant _man;

        public Inventur(Mandant man, DateTime zaehldatum, short belegjahr)
        {
            _man = man;
            Zaehldatum = zaehldatum;
            Belegjahr = belegjahr;
        }

        public Mandant Mandant { get => _man; set => _man = value; }
        public DateTime Zaehldatum { get; }
        public short Belegjahr { get; }
        public Renlarex.OfficeLine.Shared.ApplicationStateInfo Errors { get; } = new Renlarex.OfficeLine.Shared.ApplicationStateInfo();

        public void KorrekturenInsert(int position, int korrekturart, string beschreibung, int zaehllisteId)
        {
            var cmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(
                "INSERT INTO KHKIVBelegeKorrekturen (Mandant, ZaehllisteID, Position, Korrekturart, Beschreibung, Datum, Benutzer) VALUES (@Mandant, @ZaehllisteID, @Position, @Korrekturart, @Beschreibung, GETDATE(), @Benutzer)");
            cmd.AppendInParameter("Mandant", typeof(short), _man.Id);
            cmd.AppendInParameter("ZaehllisteID", typeof(int), zaehllisteId);
            cmd.AppendInParameter("Position", typeof(int), position);
            cmd.AppendInParameter("Korrekturart", typeof(int), korrekturart);
            cmd.AppendInParameter("Beschreibung", typeof(string), beschreibung);
            cmd.AppendInParameter("Benutzer", typeof(string), _man.Benutzer.Name);
            cmd.ExecuteNonQuery();
        }

        /// <summary>Records the stock rows of article, variant and bin that the line counts (withdrawal method).</summary>
        public void InsertZugangskennung(string artikelnummer, int auspraegungId, int platzId, int zaehllisteId, int position)
        {
            Fill("INSERT INTO KHKIVBelegePositionenZugaenge (Mandant, ZaehllisteID, Position, BestandsID, Bestand) " +
                 "SELECT Mandant, @ZaehllisteID, @Position, BestandsID, Bestand FROM ELBELORLagerplatzbestaende " + StockWhere,
                 artikelnummer, auspraegungId, platzId, zaehllisteId, position);
        }

        /// <summary>Adds the bin's batches and serial numbers of the article to the line, with their book quantity.</summary>
        public void InsertEntnahmeverfahrenNachweispflicht(string artikelnummer, int auspraegungId, int platzId, int zaehllisteId, int position)
        {
            Fill("INSERT INTO KHKIVBelegePositionenChargen (Mandant, ZaehllisteID, Position, Charge, BestandsID, IVBestandsID, Gezaehlt, Lagerbestand) " +
                 "SELECT c.Mandant, @ZaehllisteID, @Position, c.Charge, c.BestandsID, 0, 0, c.Menge FROM ELBELORLagerplatzbestaendeChargen c " +
                 "INNER JOIN ELBELORLagerplatzbestaende b ON b.Mandant = c.Mandant AND b.BestandsID = c.BestandsID " +
                 "WHERE b.Mandant = @Mandant AND b.Artikelnummer = @Artikelnummer AND b.AuspraegungID = @AuspraegungID AND b.PlatzID = @PlatzID",
                 artikelnummer, auspraegungId, platzId, zaehllisteId, position);
            Fill("INSERT INTO KHKIVBelegePositionenSerienNr (Mandant, ZaehllisteID, Position, Seriennummer, BestandsID, IVBestandsID, Gezaehlt, Lagerbestand) " +
                 "SELECT s.Mandant, @ZaehllisteID, @Position, s.Seriennummer, s.BestandsID, 0, 0, 1 FROM ELBELORLagerplatzbestaendeSerienNr s " +
                 "INNER JOIN ELBELORLagerplatzbestaende b ON b.Mandant = s.Mandant AND b.BestandsID = s.BestandsID " +
                 "WHERE b.Mandant = @Mandant AND b.Artikelnummer = @Artikelnummer AND b.AuspraegungID = @AuspraegungID AND b.PlatzID = @PlatzID",
                 artikelnummer, auspraegungId, platzId, zaehllisteId, position);
        }

        private const string StockWhere = "WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND PlatzID = @PlatzID";

        private void Fill(string sql, string artikelnummer, int auspraegungId, int platzId, int zaehllisteId, int position)
        {
            var cmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sql);
            cmd.AppendInParameter("Mandant", typeof(short), _man.Id);
            cmd.AppendInParameter("ZaehllisteID", typeof(int), zaehllisteId);
            cmd.AppendInParameter("Position", typeof(int), position);
            cmd.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
            cmd.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
            cmd.AppendInParameter("PlatzID", typeof(int), platzId);
            cmd.ExecuteNonQuery();
        }
    }
}
