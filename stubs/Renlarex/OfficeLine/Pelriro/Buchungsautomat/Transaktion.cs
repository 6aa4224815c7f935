// Stand-in for the Renlarex host: the booking automat of the accounting (Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion).
// Update writes the booking (ELBELORBuchungsjournal) with its cost bookings (ELBELORKostenbuchungen) and open items
// (ELBELOROffenePosten) under a new transaction number (Tan) and returns it, 0 with the reasons in Mandant.ApplicationStateInfo
// when an account is missing or debit and credit are the same; IsDeletable/Delete work on a saved Tan (error 1201: not saved).
using System;
using System.Data;
using System.Linq;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class Transaktion
    {
        private readonly Mandant _man;

        public Transaktion(Mandant man) { _man = man; }

        public Buchung Buchung { get; private set; }

        public void AddNew() => Buchung = new Buchung();

        public int Update(bool mitPruefung)
        {
            var b = Buchung;
            if (b == null) { _man.ApplicationStateInfo.AppendError(1200, "Keine Buchung."); return 0; }
            if (b.KontoSoll == null || string.IsNullOrEmpty(b.KontoSoll.Kontonummer)) _man.ApplicationStateInfo.AppendError(1202, "Sollkonto fehlt oder ist nicht angelegt.");
            if (b.KontoHaben == null || string.IsNullOrEmpty(b.KontoHaben.Kontonummer)) _man.ApplicationStateInfo.AppendError(1203, "Habenkonto fehlt oder ist nicht angelegt.");
            if (_man.ApplicationStateInfo.NumberOfErrors > 0) return 0;
            if (b.KontoSoll.Kontonummer == b.KontoHaben.Kontonummer) { _man.ApplicationStateInfo.AppendError(1204, "Soll- und Habenkonto sind gleich."); return 0; }
            return Write(_man, b);
        }

        /// <summary>Writes a booking with its cost bookings and open items; the new Tan.</summary>
        internal static int Write(Mandant man, Buchung b)
        {
            int tan = man.MainDevice.GetTan("Buchungsjournal", man.Id);
            Exec(man, "INSERT INTO ELBELORBuchungsjournal (Mandant, Tan, SitzungsHandle, Journal, Periode, BelegDatum, BuchungsDatum, BelegNummer, BuchungsText, KontoSoll, KontoHaben, Betrag, BetragEW, Attribut) VALUES (@m, @t, @s, @j, @p, @bd, @d, @n, @x, @ks, @kh, @b, @bew, @a)",
                ("m", man.Id), ("t", tan), ("s", b.SitzungsHandle), ("j", b.Journal), ("p", b.Periode), ("bd", b.BelegDatum), ("d", b.BuchungsDatum), ("n", b.BelegNummer), ("x", b.BuchungsText),
                ("ks", b.KontoSoll?.Kontonummer), ("kh", b.KontoHaben?.Kontonummer), ("b", b.BuchungsBetrag), ("bew", b.BuchungsBetragEW), ("a", b.Attribut));
            foreach (var k in b.KostenBuchungenSoll)
                Exec(man, "INSERT INTO ELBELORKostenbuchungen (Mandant, Tan, Kostenstelle, Kostentraeger, Betrag, BetragEW) VALUES (@m, @t, @ks, @kt, @b, @bew)",
                    ("m", man.Id), ("t", tan), ("ks", k.KostenstellenNummer), ("kt", k.KostentraegerNummer), ("b", k.Betrag), ("bew", k.BetragEW));
            foreach (var o in b.OPPositionen)
                Exec(man, "INSERT INTO ELBELOROffenePosten (Mandant, Tan, OPNummer, Kto, KontoTyp, Betrag, Datum) VALUES (@m, @t, @o, @k, @kt, @b, @d)",
                    ("m", man.Id), ("t", tan), ("o", o.OPNummer), ("k", o.KontokorrentNummer), ("kt", o.KontoTyp), ("b", o.Betrag), ("d", o.Datum == default(DateTime) ? b.BelegDatum : o.Datum));
            return tan;
        }

        public bool IsDeletable(int tan)
        {
            if (Convert.ToInt32(Scalar(_man, "SELECT COUNT(*) FROM ELBELORBuchungsjournal WHERE Mandant = @m AND Tan = @t", ("m", _man.Id), ("t", tan))) > 0) return true;
            _man.ApplicationStateInfo.AppendError(1201, "Buchung " + tan + " nicht gespeichert.");
            return false;
        }

        public bool Delete(int tan)
        {
            if (!IsDeletable(tan)) return false;
            foreach (var t in new[] { "ELBELORKostenbuchungen", "ELBELOROffenePosten", "ELBELORBuchungsjournal" })
                Exec(man: _man, sql: "DELETE FROM " + t + " WHERE Mandant = @m AND Tan = @t", args: new (string, object)[] { ("m", _man.Id), ("t", tan) });
            return true;
        }

        private static IDbCommand Command(Mandant man, string sql, (string, object)[] args)
        {
            var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand();
            cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
            cmd.CommandText = sql;
            foreach (var (n, v) in args) Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, n, v ?? DBNull.Value);
            return cmd;
        }

        internal static int Exec(Mandant man, string sql, params (string, object)[] args)
        {
            using (var cmd = Command(man, sql, args)) return cmd.ExecuteNonQuery();
        }

        internal static object Scalar(Mandant man, string sql, params (string, object)[] args)
        {
            using (var cmd = Command(man, sql, args)) return cmd.ExecuteScalar();
        }
    }
}
