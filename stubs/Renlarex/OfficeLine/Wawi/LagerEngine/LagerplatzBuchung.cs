// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung: one stock booking of an
// article on storage bins. Save books it in the company database: an issue lowers the stock row of
// (source bin, article, variant) in ELBELORLagerplatzbestaende, a receipt raises the one of the target bin, a transfer
// does both; batches go to ELBELORLagerplatzbestaendeChargen, serial numbers to ELBELORLagerplatzbestaendeSerienNr,
// and the booking itself is written to ELBELORLagerplatzbuchungen under a new BuchungsHandle (or the BuchungsHandleNew
// the caller drew). Validate checks a booking (and books it at once when asked); Undo takes a saved booking back.
using System;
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

        public LagerplatzBuchung(Mandant man, DateTime applikationsDatum, short mandantenJahr, bool readOnly) : this(man, applikationsDatum, mandantenJahr)
        {
            Lagerbewegungsart = new Lagerbewegungsart(man, applikationsDatum);
        }

        public DateTime ApplikationsDatum { get; }
        /// <summary>The number the booking is saved under when the caller draws it beforehand.</summary>
        public int BuchungsHandleNew { get; set; }
        public LagerPosition LagerPosition { get; set; }
        /// <summary>The central movement log is left out for this booking (the stand-in keeps no such log).</summary>
        public bool LagerBewegungsProtokollDeactivate { get; set; }
        public bool IstGespeichert { get; private set; }
        public short MandantenJahr { get; }
        public Lagerbewegungsart Lagerbewegungsart { get; set; }
        public string Bewegungsart { get; set; }
        public int BuchungsHandle { get; set; }
        /// <summary>The stock row (ELBELORLagerplatzbestaende.BestandsID) the booking is meant for.</summary>
        public int BestandsHandle { get; set; }
        public string Referenz { get; set; }
        public string MeldungsText { get; set; }
        public short Status { get; set; }
        public string Zugangskennung { get; set; }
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
        /// <summary>The batch entries the stock booking data service sent with the booking.</summary>
        public DataServiceLagerplatzbuchungTransfer DataServiceLagerplatzbuchungTransfer { get; set; } = new DataServiceLagerplatzbuchungTransfer();
        public AbbuchBestand AbbuchBestand { get; } = new AbbuchBestand();
        public ParameterBag GarritixProperties { get; set; } = new ParameterBag();
        public ApplicationStateInfo Errors { get; set; } = new ApplicationStateInfo();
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
                BuchungsHandle = BuchungsHandleNew != 0 ? BuchungsHandleNew : _man.MainDevice.GetTan("ELBELORLagerplatzbuchungen", _man.Id);
                var cmd = conn.CreateSqlStringCommand("INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Job, Bewegungsart, Bestandswirkung, Artikelnummer, AuspraegungID, HerkunftsLPKennung, ZielLPKennung, MengeLager, MengeBasis, Einstandspreis, Einzelpreis, Referenz, Memo, Bewegungsdatum, Eingangsdatum, Jahr, Benutzer) "
                    + "VALUES (@Mandant, @BuchungsID, @Job, @Bewegungsart, @Bestandswirkung, @Artikelnummer, @AuspraegungID, @HerkunftsLPKennung, @ZielLPKennung, @MengeLager, @MengeBasis, @Einstandspreis, @Einzelpreis, @Referenz, @Memo, @Bewegungsdatum, @Eingangsdatum, @Jahr, @Benutzer)");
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
                cmd.AppendInParameter("Eingangsdatum", typeof(DateTime), Eingangsdatum == DateTime.MinValue ? (object)DBNull.Value : Eingangsdatum);
                cmd.AppendInParameter("Jahr", typeof(short), MandantenJahr);
                cmd.AppendInParameter("Benutzer", typeof(string), _man.Benutzer.Name);
                cmd.ExecuteNonQuery();
                conn.CommitTransaction();
                IstGespeichert = true;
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

        /// <summary>Checks the booking on its bins (the stock only while the company forbids negative stock, setting 2);
        /// with <paramref name="bestandBuchen"/> a valid booking is saved at once, else it waits for the batch run.</summary>
        public bool Validate(Lagerplatz herkunft, Lagerplatz ziel, bool jobCleared, bool mitDispo, bool bestandBuchen)
            => Save(herkunft, ziel, null, _man.PropertyManager.PropertiesAllUsers.LagerwirtschaftLagerbestandNegativ != 2, mitDispo, true, false, !bestandBuchen);

        /// <summary>Takes a saved booking back: the stock of its bins is restored and the row deleted.</summary>
        internal static void Undo(Mandant man, int buchungsId)
        {
            var conn = man.MainDevice.GenericConnection;
            string artikel;
            int auspraegung, herkunft, ziel;
            decimal menge;
            using (var r = conn.ExecuteReader("SELECT Artikelnummer, AuspraegungID, HerkunftsLPKennung, ZielLPKennung, MengeLager FROM ELBELORLagerplatzbuchungen WHERE Mandant = "
                                              + man.Id + " AND BuchungsID = " + buchungsId))
            {
                if (!r.Read()) return;
                artikel = r.GetString("Artikelnummer");
                auspraegung = r.GetInt32("AuspraegungID");
                herkunft = r.GetInt32("HerkunftsLPKennung");
                ziel = r.GetInt32("ZielLPKennung");
                menge = r.GetDecimal("MengeLager");
            }
            var back = new LagerplatzBuchung(man, DateTime.Today, 0) { Artikelnummer = artikel, AuspraegungsHandle = auspraegung, MengeLager = menge };
            if (herkunft != 0) back.Book(herkunft, 1);
            if (ziel != 0) back.Book(ziel, -1);
            conn.ExecuteNonQuery("DELETE FROM ELBELORLagerplatzbuchungen WHERE Mandant = " + man.Id + " AND BuchungsID = " + buchungsId);
        }

        /// <summary>Takes a saved booking back: its stock change is reversed and its row deleted.</summary>
        public bool Delete()
        {
            Errors.Clear();
            if (BuchungsHandle == 0)
            {
                Errors.AppendError(25020, "Die Lagerbuchung ist nicht gespeichert.");
                return false;
            }
            var where = "Mandant = " + _man.Id + " AND BuchungsID = " + BuchungsHandle;
            int herkunft = _man.MainDevice.Lookup.GetInt32("HerkunftsLPKennung", "ELBELORLagerplatzbuchungen", where);
            int ziel = _man.MainDevice.Lookup.GetInt32("ZielLPKennung", "ELBELORLagerplatzbuchungen", where);
            // the stored booking's article and quantity are taken back (a caller may know only the booking's handle)
            Artikelnummer = _man.MainDevice.Lookup.GetString("Artikelnummer", "ELBELORLagerplatzbuchungen", where);
            AuspraegungsHandle = _man.MainDevice.Lookup.GetInt32("AuspraegungID", "ELBELORLagerplatzbuchungen", where);
            MengeLager = _man.MainDevice.Lookup.GetDecimal("MengeLager", "ELBELORLagerplatzbuchungen", where);
            var conn = _man.MainDevice.GenericConnection;
            conn.BeginTransaction();
            try
            {
                if (ziel != 0) Book(ziel, -1);
                if (herkunft != 0) Book(herkunft, 1);
                conn.CreateSqlStringCommand("DELETE FROM ELBELORLagerplatzbuchungen WHERE " + where).ExecuteNonQuery();
                conn.CommitTransaction();
                BuchungsHandle = 0;
                return true;
            }
            catch (Exception ex)
            {
                conn.RollbackTransaction();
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
                var ins = conn.CreateSqlStringCommand("INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand, Lagerkennung) VALUES (@Mandant, @BestandsID, @PlatzID, @Artikelnummer, @AuspraegungID, 0, (SELECT Lagerkennung FROM ELBELORLagerplaetze WHERE Mandant = @Mandant AND PlatzID = @PlatzID))");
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

        /// <summary>The date the goods came in (019: the filling date), saved with the booking.</summary>
        public DateTime Eingangsdatum { get; set; }
        /// <summary>The booking heeds pending (not yet booked) bookings; the stand-in books each booking at once, so there are none.</summary>
        public bool CheckSchwebendeBuchung { get; set; }
        /// <summary>The purchase / sales document position a booking of a document belongs to, 0 for a plain stock booking.</summary>
        public int EKBelegPositionsHandle { get; set; }
        public int VKBelegPositionsHandle { get; set; }
    }
}
