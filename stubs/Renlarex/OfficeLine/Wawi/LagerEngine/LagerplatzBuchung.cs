// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung: one stock booking of an
// article on storage bins. Save books it in the company database: an issue lowers the stock row of
// (source bin, article, variant) in ELBELORLagerplatzbestaende, a receipt raises the one of the target bin, a transfer
// does both; batches go to ELBELORLagerplatzbestaendeChargen, serial numbers to ELBELORLagerplatzbestaendeSerienNr,
// and the booking itself is written to ELBELORLagerplatzbuchungen under a new BuchungsHandle. Validate / Save(job, …) book
// as 188 calls them: the stock row of (bin, article, variant, batch) changes by MengeBasis.
using System;
using System.Collections.Generic;
using Renlarex.Core.Tools;
using System.Globalization;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerplatzBuchung : Data<LagerplatzBuchung>
    {
        private readonly Mandant _man;

        public LagerplatzBuchung(Mandant man, DateTime applikationsDatum, short mandantenJahr)
        {
            _man = man;
            ApplikationsDatum = applikationsDatum;
            MandantenJahr = mandantenJahr;
            Bewegungsdatum = applikationsDatum;
        }

        /// <summary>A booking as 188 makes it: the movement type is set through Lagerbewegungsart.Bewegungsart.</summary>
        public LagerplatzBuchung(Mandant man, DateTime datum, short mandantenJahr, bool readOnly) : this(man, datum, mandantenJahr)
        {
            Bewegungsdatum = datum.Date;
            Lagerbewegungsart = new Lagerbewegungsart(man, datum);
        }

        private Lagerplatz _quelle;
        private Lagerplatz _ziel;

        public DateTime ApplikationsDatum { get; }
        public short MandantenJahr { get; set; }
        public Lagerbewegungsart Lagerbewegungsart { get; set; }
        public int BuchungsHandleNew { get; set; }
        public LagerPosition LagerPosition { get; set; }
        public bool LagerBewegungsProtokollDeactivate { get; set; }
        public bool IstGespeichert { get; private set; }
        public string Bewegungsart { get; set; }
        public int BuchungsHandle { get; set; }
        public string Referenz { get; set; }
        public string Memo { get; set; }
        public DateTime Bewegungsdatum { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungsHandle { get; set; }
        public decimal MengeBasis { get; set; }
        public decimal MengeLager { get; set; }
        public decimal Einstandspreis { get; set; }
        public decimal Einzelpreis { get; set; }
        public decimal MittlererEKPreis { get; set; }
        public bool SerienNummernPflichtigkeit { get; set; }
        public SeriennummernEintragCollection SerienNummernCollection { get; set; } = new SeriennummernEintragCollection();
        public bool ChargenPflichtigkeit { get; set; }
        public ChargenEintragCollection ChargenCollection { get; set; } = new ChargenEintragCollection();
        public AbbuchBestand AbbuchBestand { get; } = new AbbuchBestand();
        public ParameterBag GarritixProperties { get; } = new ParameterBag();
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();
        public Renlarex.OfficeLine.Wawi.Basic.Message Message { get; set; }

        /// <summary>
        /// Books the movement. False with Errors filled when the article or a needed bin is unknown, or an issue
        /// finds too little stock (the engine's question 42710 "Bestand reicht nicht" may be answered Yes by a
        /// Message handler, or by trotzWarnungSpeichern, to book below zero).
        /// </summary>
        public bool Save(Lagerplatz herkunft, Lagerplatz ziel, LagerJob lagerJob, bool trotzWarnungSpeichern, bool mitDispo, bool mitTransaktion, bool mitGarritix, bool nurPruefen)
        {
            Errors.Clear();
            var art = Lagerbewegungsart ?? new Lagerbewegungsart(_man, ApplikationsDatum) { Bewegungsart = Bewegungsart };
            if (!art.Existiert) Errors.AppendError(25020, "Lagerbewegungsart '" + art.Bewegungsart + "' ist nicht vorhanden.");
            if (!_man.MainDevice.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", "Mandant = " + _man.Id + " AND Artikelnummer = " + Quote(Artikelnummer)))
                Errors.AppendError(25020, "Artikel '" + Artikelnummer + "' ist nicht vorhanden.");
            bool abgang = art.IstAbgang || art.IstUmbuchung, zugang = art.IstZugang || art.IstUmbuchung;
            if (abgang && !PlatzExists(herkunft)) Errors.AppendError(25020, "Herkunftslagerplatz fehlt oder ist nicht vorhanden.");
            if (zugang && !PlatzExists(ziel)) Errors.AppendError(25020, "Ziellagerplatz fehlt oder ist nicht vorhanden.");
            if (Errors.NumberOfErrors > 0) return false;

            if (abgang && !trotzWarnungSpeichern)
            {
                var bestand = _man.MainDevice.Lookup.GetDecimal("Bestand", "ELBELORLagerplatzbestaende", BestandWhere(herkunft.PlatzHandle));
                if (bestand < MengeLager)
                {
                    var text = string.Format(CultureInfo.InvariantCulture, "Bestand von '{0}' auf Platz {1} reicht nicht ({2} < {3}). Trotzdem buchen?", Artikelnummer, herkunft.PlatzHandle, bestand, MengeLager);
                    var answer = Message?.DoMessageBox(42710, text, 7) ?? 7;
                    if (answer != 6)
                    {
                        Errors.AppendError(25020, text);
                        return false;
                    }
                }
            }
            if (nurPruefen) return true;

            var conn = _man.MainDevice.GenericConnection;
            conn.BeginTransaction();
            try
            {
                if (abgang) Book(herkunft.PlatzHandle, -1);
                if (zugang) Book(ziel.PlatzHandle, 1);
                lagerJob?.EnsureSaved();
                BuchungsHandle = _man.MainDevice.GetTan("ELBELORLagerplatzbuchungen", _man.Id);
                var cmd = conn.CreateSqlStringCommand("INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Job, Bewegungsart, Bestandswirkung, Artikelnummer, AuspraegungID, HerkunftsLPKennung, ZielLPKennung, MengeLager, MengeBasis, Einstandspreis, Einzelpreis, Referenz, Memo, Bewegungsdatum, Jahr, Benutzer) "
                    + "VALUES (@Mandant, @BuchungsID, @Job, @Bewegungsart, @Bestandswirkung, @Artikelnummer, @AuspraegungID, @HerkunftsLPKennung, @ZielLPKennung, @MengeLager, @MengeBasis, @Einstandspreis, @Einzelpreis, @Referenz, @Memo, @Bewegungsdatum, @Jahr, @Benutzer)");
                cmd.AppendInParameter("Mandant", typeof(short), _man.Id);
                cmd.AppendInParameter("BuchungsID", typeof(int), BuchungsHandle);
                cmd.AppendInParameter("Job", typeof(int), lagerJob?.JobHandle ?? 0);
                cmd.AppendInParameter("Bestandswirkung", typeof(short), art.Wirkung);
                cmd.AppendInParameter("Bewegungsart", typeof(string), art.Bewegungsart);
                cmd.AppendInParameter("Artikelnummer", typeof(string), Artikelnummer);
                cmd.AppendInParameter("AuspraegungID", typeof(int), AuspraegungsHandle);
                cmd.AppendInParameter("HerkunftsLPKennung", typeof(int), abgang ? herkunft.PlatzHandle : 0);
                cmd.AppendInParameter("ZielLPKennung", typeof(int), zugang ? ziel.PlatzHandle : 0);
                cmd.AppendInParameter("MengeLager", typeof(decimal), MengeLager);
                cmd.AppendInParameter("MengeBasis", typeof(decimal), MengeBasis);
                cmd.AppendInParameter("Einstandspreis", typeof(decimal), Einstandspreis);
                cmd.AppendInParameter("Einzelpreis", typeof(decimal), Einzelpreis);
                cmd.AppendInParameter("Referenz", typeof(string), Referenz);
                cmd.AppendInParameter("Memo", typeof(string), Memo);
                cmd.AppendInParameter("Bewegungsdatum", typeof(DateTime), Bewegungsdatum);
                cmd.AppendInParameter("Jahr", typeof(short), MandantenJahr);
                cmd.AppendInParameter("Benutzer", typeof(string), _man.Benutzer.Name);
                cmd.ExecuteNonQuery();
                conn.CommitTransaction();
                return true;
            }
            catch (Exception ex)
            {
                conn.RollbackTransaction();
                BuchungsHandle = 0;
                Errors.AppendError(25020, ex.Message);
                return false;
            }
        }

        bool Data<LagerplatzBuchung>.Save(ref Lagerplatz herkunft, ref Lagerplatz ziel, LagerJob lagerJob, bool trotzWarnungSpeichern, bool mitDispo, bool mitTransaktion, bool mitGarritix, bool nurPruefen)
            => Save(herkunft, ziel, lagerJob, trotzWarnungSpeichern, mitDispo, mitTransaktion, mitGarritix, nurPruefen);

        private static string Quote(string s) => "'" + (s ?? string.Empty).Replace("'", "''") + "'";

        private bool PlatzExists(Lagerplatz platz)
            => platz != null && platz.PlatzHandle > 0 && _man.MainDevice.Lookup.RowExists("PlatzID", "ELBELORLagerplaetze", "Mandant = " + _man.Id + " AND PlatzID = " + platz.PlatzHandle);

        private string BestandWhere(int platzId)
            => "Mandant = " + _man.Id + " AND PlatzID = " + platzId + " AND Artikelnummer = " + Quote(Artikelnummer) + " AND AuspraegungID = " + AuspraegungsHandle;

        private void Book(int platzId, int sign)
        {
            var conn = _man.MainDevice.GenericConnection;
            var lookup = _man.MainDevice.Lookup;
            var bestandsId = lookup.GetInt32("BestandsID", "ELBELORLagerplatzbestaende", BestandWhere(platzId));
            if (bestandsId == 0)
            {
                bestandsId = _man.MainDevice.GetTan("ELBELORLagerplatzbestaende", _man.Id);
                var ins = conn.CreateSqlStringCommand("INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (@Mandant, @BestandsID, @PlatzID, @Artikelnummer, @AuspraegungID, 0)");
                ins.AppendInParameter("Mandant", typeof(short), _man.Id);
                ins.AppendInParameter("BestandsID", typeof(int), bestandsId);
                ins.AppendInParameter("PlatzID", typeof(int), platzId);
                ins.AppendInParameter("Artikelnummer", typeof(string), Artikelnummer);
                ins.AppendInParameter("AuspraegungID", typeof(int), AuspraegungsHandle);
                ins.ExecuteNonQuery();
            }
            var upd = conn.CreateSqlStringCommand("UPDATE ELBELORLagerplatzbestaende SET Bestand = ISNULL(Bestand, 0) + @Menge WHERE Mandant = @Mandant AND BestandsID = @BestandsID");
            upd.AppendInParameter("Menge", typeof(decimal), sign * MengeLager);
            upd.AppendInParameter("Mandant", typeof(short), _man.Id);
            upd.AppendInParameter("BestandsID", typeof(int), bestandsId);
            upd.ExecuteNonQuery();

            if (ChargenPflichtigkeit && ChargenCollection != null)
                foreach (var ch in ChargenCollection)
                {
                    var where = "Mandant = " + _man.Id + " AND BestandsID = " + bestandsId + " AND Charge = " + Quote(ch.Charge);
                    var sql = lookup.RowExists("Charge", "ELBELORLagerplatzbestaendeChargen", where)
                        ? "UPDATE ELBELORLagerplatzbestaendeChargen SET Menge = ISNULL(Menge, 0) + @Menge WHERE Mandant = @Mandant AND BestandsID = @BestandsID AND Charge = @Charge"
                        : "INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (@Mandant, @BestandsID, @Charge, @Menge)";
                    var c = conn.CreateSqlStringCommand(sql);
                    c.AppendInParameter("Menge", typeof(decimal), sign * ch.Menge);
                    c.AppendInParameter("Mandant", typeof(short), _man.Id);
                    c.AppendInParameter("BestandsID", typeof(int), bestandsId);
                    c.AppendInParameter("Charge", typeof(string), ch.Charge);
                    c.ExecuteNonQuery();
                    conn.CreateSqlStringCommand("DELETE FROM ELBELORLagerplatzbestaendeChargen WHERE " + where + " AND Menge = 0").ExecuteNonQuery();
                }

            if (SerienNummernPflichtigkeit && SerienNummernCollection != null)
                foreach (var sn in SerienNummernCollection)
                {
                    var c = conn.CreateSqlStringCommand(sign > 0
                        ? "INSERT INTO ELBELORLagerplatzbestaendeSerienNr (Mandant, BestandsID, Seriennummer) VALUES (@Mandant, @BestandsID, @Seriennummer)"
                        : "DELETE FROM ELBELORLagerplatzbestaendeSerienNr WHERE Mandant = @Mandant AND BestandsID = @BestandsID AND Seriennummer = @Seriennummer");
                    c.AppendInParameter("Mandant", typeof(short), _man.Id);
                    c.AppendInParameter("BestandsID", typeof(int), bestandsId);
                    c.AppendInParameter("Seriennummer", typeof(string), sn.Seriennummer);
                    c.ExecuteNonQuery();
                }
        }

        /// <summary>Checks the movement: article, bins, quantity, batches and serial numbers, and on a withdrawal
        /// the stock of the source bin. With <paramref name="bestandBuchen"/> a valid movement is booked at once.</summary>
        public bool Validate(Lagerplatz quelle, Lagerplatz ziel, bool jobCleared, bool nurPruefen, bool bestandBuchen)
        {
            _quelle = quelle;
            _ziel = ziel;
            Errors.Clear();
            var platzQuelle = quelle?.PlatzHandle ?? 0;
            var platzZiel = ziel?.PlatzHandle ?? 0;
            if (!_man.MainDevice.Lookup.RowExists("Artikelnummer", "ELBELORArtikel", "Mandant = " + _man.Id + " AND Artikelnummer = " + SqlStrings.ToSqlString(Artikelnummer)))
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
            if (BuchungsHandleNew == 0) BuchungsHandleNew = _man.MainDevice.GetTan("ELBELORLagerplatzbuchungen", _man.Id);
            var platzQuelle = quelle?.PlatzHandle ?? 0;
            var platzZiel = ziel?.PlatzHandle ?? 0;
            var charge = ChargenPflichtigkeit && ChargenCollection != null && ChargenCollection.Count > 0 ? ChargenCollection[0].Charge : string.Empty;
            var conn = _man.MainDevice.GenericConnection;
            var cmd = conn.CreateSqlStringCommand("INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Job, Jahr, Bewegungsart, Bewegungsdatum, Artikelnummer, AuspraegungID, "
                                                 + "HerkunftsLPKennung, ZielLPKennung, MengeBasis, MengeLager, Einstandspreis, Referenz) "
                                                 + "VALUES (@man, @id, @job, @jahr, @art, @datum, @artikel, @auspraegung, @quelle, @ziel, @basis, @lager, @ek, @ref)");
            cmd.AppendInParameter("man", typeof(short), _man.Id);
            cmd.AppendInParameter("id", typeof(int), BuchungsHandleNew);
            cmd.AppendInParameter("job", typeof(int), job == null ? 0 : (job.JobHandle != 0 ? job.JobHandle : job.JobHandleNew));
            cmd.AppendInParameter("jahr", typeof(short), MandantenJahr);
            cmd.AppendInParameter("art", typeof(string), Lagerbewegungsart.Bewegungsart);
            cmd.AppendInParameter("datum", typeof(DateTime), Bewegungsdatum);
            cmd.AppendInParameter("artikel", typeof(string), Artikelnummer);
            cmd.AppendInParameter("auspraegung", typeof(int), AuspraegungsHandle);
            cmd.AppendInParameter("quelle", typeof(int), platzQuelle);
            cmd.AppendInParameter("ziel", typeof(int), platzZiel);
            cmd.AppendInParameter("basis", typeof(decimal), MengeBasis);
            cmd.AppendInParameter("lager", typeof(decimal), MengeLager);
            cmd.AppendInParameter("ek", typeof(decimal), Einstandspreis);
            cmd.AppendInParameter("ref", typeof(string), Referenz);
            cmd.ExecuteNonQuery();
            var serien = SerienNummernPflichtigkeit ? SerienNummernCollection : null;
            if (platzQuelle != 0) BestandAendern(_man, platzQuelle, Artikelnummer, AuspraegungsHandle, charge, -MengeBasis, serien);
            if (platzZiel != 0) BestandAendern(_man, platzZiel, Artikelnummer, AuspraegungsHandle, charge, MengeBasis, serien);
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
                id = mandant.MainDevice.GetTan("ELBELORLagerplatzbestaende", mandant.Id);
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
            using (var r = conn.ExecuteReader("SELECT Artikelnummer, AuspraegungID, '' AS Charge, HerkunftsLPKennung AS PlatzIDQuelle, ZielLPKennung AS PlatzIDZiel, MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Mandant = "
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
}
