// Stand-in for the Renlarex host: one stock movement from a source bin and/or to a target bin, stored in
// ELBELORLagerplatzbuchungen, the stock in ELBELORLagerplatzbestaende (and ...SerienNr)
// (Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung; Lagerbewegungsart is its movement type).
using System;
using System.Collections.Generic;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerplatzBuchung
    {
        private readonly Mandant _mandant;
        private Lagerplatz _quelle;
        private Lagerplatz _ziel;

        public LagerplatzBuchung(Mandant mandant, DateTime datum, short mandantenJahr, bool readOnly)
        {
            _mandant = mandant;
            Bewegungsdatum = datum.Date;
            MandantenJahr = mandantenJahr;
        }

        public short MandantenJahr { get; set; }
        public Lagerbewegungsart Lagerbewegungsart { get; } = new Lagerbewegungsart();
        public string Artikelnummer { get; set; } = string.Empty;
        public int AuspraegungsHandle { get; set; }
        public DateTime Bewegungsdatum { get; set; }
        public int BuchungsHandleNew { get; set; }
        public decimal MengeBasis { get; set; }
        public decimal MengeLager { get; set; }
        public decimal Einstandspreis { get; set; }
        public string Referenz { get; set; } = string.Empty;
        public bool ChargenPflichtigkeit { get; set; }
        public bool SerienNummernPflichtigkeit { get; set; }
        public ChargenEintragCollection ChargenCollection { get; set; } = new ChargenEintragCollection();
        public SeriennummernEintragCollection SerienNummernCollection { get; set; } = new SeriennummernEintragCollection();
        public LagerPosition LagerPosition { get; set; }
        public bool LagerBewegungsProtokollDeactivate { get; set; }
        public bool IstGespeichert { get; private set; }
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();

        /// <summary>Checks the movement: article, bins, quantity, batches and serial numbers, and on a withdrawal
        /// the stock of the source bin. With <paramref name="bestandBuchen"/> a valid movement is booked at once.</summary>
        public bool Validate(Lagerplatz quelle, Lagerplatz ziel, bool jobCleared, bool nurPruefen, bool bestandBuchen)
        {
            _quelle = quelle;
            _ziel = ziel;
            Errors.Clear();
            var platzQuelle = quelle?.PlatzHandle ?? 0;
            var platzZiel = ziel?.PlatzHandle ?? 0;
            if (!_mandant.MainDevice.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", "Mandant = " + _mandant.Id + " AND Artikelnummer = " + SqlStrings.ToSqlString(Artikelnummer)))
                Errors.AppendError(7001, "Artikel " + Artikelnummer + " ist nicht vorhanden.");
            if (platzQuelle == 0 && platzZiel == 0)
                Errors.AppendError(7002, "Kein Lagerplatz angegeben.");
            if (MengeBasis == 0)
                Errors.AppendError(7003, "Die Menge ist 0.");
            if (ChargenPflichtigkeit && (ChargenCollection == null || ChargenCollection.Count == 0))
                Errors.AppendError(7004, "Artikel " + Artikelnummer + " ist chargenpflichtig: keine Charge angegeben.");
            if (SerienNummernPflichtigkeit && (SerienNummernCollection == null || SerienNummernCollection.Count != Math.Abs(Math.Truncate(MengeBasis))))
                Errors.AppendError(7005, "Artikel " + Artikelnummer + " ist seriennummernpflichtig: die Zahl der Seriennummern passt nicht zur Menge.");
            if (platzQuelle != 0 && Errors.Count == 0)
            {
                quelle.GetBestandArtikel(Artikelnummer, AuspraegungsHandle);
                if (quelle.Bestand < MengeBasis)
                    Errors.AppendError(7006, "Bestand auf Lagerplatz " + platzQuelle + " reicht nicht (" + quelle.Bestand + " < " + MengeBasis + ").");
            }
            if (Errors.Count > 0) return false;
            if (bestandBuchen && !nurPruefen) Save(null);
            return true;
        }

        /// <summary>Writes the movement and changes the stock of both bins.</summary>
        public bool Save(LagerJob job) => Save(job, _quelle, _ziel);

        public bool Save(LagerJob job, Lagerplatz quelle, Lagerplatz ziel)
        {
            if (IstGespeichert) return true;
            if (BuchungsHandleNew == 0) BuchungsHandleNew = _mandant.MainDevice.GetTan("ELBELORLagerplatzbuchungen", _mandant.Id);
            var platzQuelle = quelle?.PlatzHandle ?? 0;
            var platzZiel = ziel?.PlatzHandle ?? 0;
            var charge = ChargenPflichtigkeit && ChargenCollection != null && ChargenCollection.Count > 0 ? ChargenCollection[0].Charge : string.Empty;
            var conn = _mandant.MainDevice.GenericConnection;
            var cmd = conn.CreateSqlStringCommand("INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, JobID, Jahr, Bewegungsart, Bewegungsdatum, Artikelnummer, AuspraegungID, "
                                                 + "PlatzIDQuelle, PlatzIDZiel, Charge, MengeBasis, MengeLager, Einstandspreis, Referenz) "
                                                 + "VALUES (@man, @id, @job, @jahr, @art, @datum, @artikel, @auspraegung, @quelle, @ziel, @charge, @basis, @lager, @ek, @ref)");
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("id", typeof(int), BuchungsHandleNew);
            cmd.AppendInParameter("job", typeof(int), job == null ? 0 : (job.JobHandle != 0 ? job.JobHandle : job.JobHandleNew));
            cmd.AppendInParameter("jahr", typeof(short), MandantenJahr);
            cmd.AppendInParameter("art", typeof(string), Lagerbewegungsart.Bewegungsart);
            cmd.AppendInParameter("datum", typeof(DateTime), Bewegungsdatum);
            cmd.AppendInParameter("artikel", typeof(string), Artikelnummer);
            cmd.AppendInParameter("auspraegung", typeof(int), AuspraegungsHandle);
            cmd.AppendInParameter("quelle", typeof(int), platzQuelle);
            cmd.AppendInParameter("ziel", typeof(int), platzZiel);
            cmd.AppendInParameter("charge", typeof(string), charge);
            cmd.AppendInParameter("basis", typeof(decimal), MengeBasis);
            cmd.AppendInParameter("lager", typeof(decimal), MengeLager);
            cmd.AppendInParameter("ek", typeof(decimal), Einstandspreis);
            cmd.AppendInParameter("ref", typeof(string), Referenz);
            cmd.ExecuteNonQuery();
            var serien = SerienNummernPflichtigkeit ? SerienNummernCollection : null;
            if (platzQuelle != 0) BestandAendern(_mandant, platzQuelle, Artikelnummer, AuspraegungsHandle, charge, -MengeBasis, serien);
            if (platzZiel != 0) BestandAendern(_mandant, platzZiel, Artikelnummer, AuspraegungsHandle, charge, MengeBasis, serien);
            IstGespeichert = true;
            return true;
        }

        internal static void BestandAendern(Mandant mandant, int platz, string artikel, int auspraegung, string charge, decimal menge, IEnumerable<SeriennummernEintrag> serien)
        {
            var conn = mandant.MainDevice.GenericConnection;
            var where = "Mandant = " + mandant.Id + " AND PlatzID = " + platz + " AND Artikelnummer = " + SqlStrings.ToSqlString(artikel)
                        + " AND AuspraegungID = " + auspraegung + " AND ISNULL(Charge, '') = " + SqlStrings.ToSqlString(charge ?? string.Empty);
            var id = ConversionHelper.ToInt32(conn.Lookup.GetValue("BestandsID", "ELBELORLagerplatzbestaende", where));
            if (id == 0)
            {
                id = ConversionHelper.ToInt32(conn.ExecuteScalar("SELECT ISNULL(MAX(BestandsID), 0) + 1 FROM ELBELORLagerplatzbestaende WHERE Mandant = " + mandant.Id));
                var ins = conn.CreateSqlStringCommand("INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) "
                                                     + "VALUES (@man, @id, @platz, @artikel, @auspraegung, @charge, 0)");
                ins.AppendInParameter("man", typeof(short), mandant.Id);
                ins.AppendInParameter("id", typeof(int), id);
                ins.AppendInParameter("platz", typeof(int), platz);
                ins.AppendInParameter("artikel", typeof(string), artikel);
                ins.AppendInParameter("auspraegung", typeof(int), auspraegung);
                ins.AppendInParameter("charge", typeof(string), charge ?? string.Empty);
                ins.ExecuteNonQuery();
            }
            var upd = conn.CreateSqlStringCommand("UPDATE ELBELORLagerplatzbestaende SET Bestand = ISNULL(Bestand, 0) + @menge WHERE Mandant = @man AND BestandsID = @id");
            upd.AppendInParameter("menge", typeof(decimal), menge);
            upd.AppendInParameter("man", typeof(short), mandant.Id);
            upd.AppendInParameter("id", typeof(int), id);
            upd.ExecuteNonQuery();
            if (serien == null) return;
            foreach (var s in serien)
            {
                var sn = conn.CreateSqlStringCommand(menge > 0
                    ? "INSERT INTO ELBELORLagerplatzbestaendeSerienNr (Mandant, BestandsID, Seriennummer) VALUES (@man, @id, @sn)"
                    : "DELETE FROM ELBELORLagerplatzbestaendeSerienNr WHERE Mandant = @man AND BestandsID = @id AND Seriennummer = @sn");
                sn.AppendInParameter("man", typeof(short), mandant.Id);
                sn.AppendInParameter("id", typeof(int), id);
                sn.AppendInParameter("sn", typeof(string), s.Seriennummer);
                sn.ExecuteNonQuery();
            }
        }

        /// <summary>Takes a saved movement back: the stock of its bins is restored and the row deleted.</summary>
        internal static void Undo(Mandant mandant, int buchungsId)
        {
            var conn = mandant.MainDevice.GenericConnection;
            string artikel = null, charge = null;
            int auspraegung = 0, quelle = 0, ziel = 0;
            decimal menge = 0;
            using (var r = conn.ExecuteReader("SELECT Artikelnummer, AuspraegungID, Charge, PlatzIDQuelle, PlatzIDZiel, MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Mandant = "
                                              + mandant.Id + " AND BuchungsID = " + buchungsId))
            {
                if (!r.Read()) return;
                artikel = r.GetString("Artikelnummer");
                auspraegung = r.GetInt32("AuspraegungID");
                charge = r.GetString("Charge");
                quelle = r.GetInt32("PlatzIDQuelle");
                ziel = r.GetInt32("PlatzIDZiel");
                menge = r.GetDecimal("MengeBasis");
            }
            if (quelle != 0) BestandAendern(mandant, quelle, artikel, auspraegung, charge, menge, null);
            if (ziel != 0) BestandAendern(mandant, ziel, artikel, auspraegung, charge, -menge, null);
            conn.ExecuteNonQuery("DELETE FROM ELBELORLagerplatzbuchungen WHERE Mandant = " + mandant.Id + " AND BuchungsID = " + buchungsId);
        }
    }

    /// <summary>The movement type of a stock movement (ZF receipt from production, EF withdrawal, ...).</summary>
    public class Lagerbewegungsart
    {
        public string Bewegungsart { get; set; } = string.Empty;
    }
}
