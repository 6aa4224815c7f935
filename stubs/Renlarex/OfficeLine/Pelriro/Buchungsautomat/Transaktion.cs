// Stand-in for the Renlarex host: the booking automat of the accounting (Renlarex.OfficeLine.Pelriro.Buchungsautomat.Transaktion).
// Update writes the booking (ELBELORBuchungserfassung, its user fields USER_… in its columns) with its cost bookings (ELBELORKostenbuchungen) and open items
// (ELBELOROffenePosten) under a new transaction number (Tan) and returns it, 0 with the reasons in Mandant.ApplicationStateInfo
// when an account is missing or debit and credit are the same; IsDeletable/Delete work on a saved Tan (error 1201: not saved);
// Load fires BuchungLoad with the loaded booking.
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

        public void AddNew() { Buchung = new Buchung(); ReadUserFields(_man, Buchung, 0); }

        /// <summary>The booking's user fields: the USER_ columns of its row (values of booking <paramref name="tan"/>, none for a new one).</summary>
        private static void ReadUserFields(Mandant man, Buchung b, int tan)
        {
            using (var cmd = Command(man, "SELECT * FROM ELBELORBuchungserfassung WHERE Mandant = @m AND Tan = @t", new (string, object)[] { ("m", man.Id), ("t", tan) }))
            using (var r = cmd.ExecuteReader())
            {
                var row = r.Read();
                for (int i = 0; i < r.FieldCount; i++)
                    if (r.GetName(i).StartsWith("USER_", StringComparison.OrdinalIgnoreCase))
                        b.UserProperties.Add(new UserDefinedField(r.GetName(i), r.GetName(i), 0, false, null, true, null) { Value = row && !r.IsDBNull(i) ? r.GetValue(i) : null });
            }
        }

        public enum BuchungsStatus : short
        {
            Erfasst = 0,
            Freigegeben = 1
        }

        /// <summary>Reads the saved booking <paramref name="tan"/> with its cost bookings; false when there is none.</summary>
        public bool Load(int tan)
        {
            using (var cmd = Command(_man, "SELECT SitzungsHandle, Journal, Periode, BelegDatum, BuchungsDatum, BelegNummer, BuchungsText, KontoSoll, KontoHaben, Betrag, BetragEW, Attribut FROM ELBELORBuchungserfassung WHERE Mandant = @m AND Tan = @t", new (string, object)[] { ("m", _man.Id), ("t", tan) }))
            using (var r = cmd.ExecuteReader())
            {
                if (!r.Read())
                {
                    _man.ApplicationStateInfo.AppendError(1201, "Buchung " + tan + " nicht gespeichert.");
                    return false;
                }
                Buchung = new Buchung
                {
                    SitzungsHandle = r.IsDBNull(0) ? 0 : Convert.ToInt32(r.GetValue(0)),
                    Journal = r.IsDBNull(1) ? (short)0 : Convert.ToInt16(r.GetValue(1)),
                    Periode = r.IsDBNull(2) ? 0 : Convert.ToInt32(r.GetValue(2)),
                    BelegDatum = r.IsDBNull(3) ? default(DateTime) : Convert.ToDateTime(r.GetValue(3)),
                    BuchungsDatum = r.IsDBNull(4) ? default(DateTime) : Convert.ToDateTime(r.GetValue(4)),
                    BelegNummer = r.IsDBNull(5) ? null : r.GetValue(5).ToString(),
                    BuchungsText = r.IsDBNull(6) ? null : r.GetValue(6).ToString(),
                    KontoSoll = r.IsDBNull(7) ? null : new Konto { Kontonummer = r.GetValue(7).ToString() },
                    KontoHaben = r.IsDBNull(8) ? null : new Konto { Kontonummer = r.GetValue(8).ToString() },
                    BuchungsBetrag = r.IsDBNull(9) ? 0m : Convert.ToDecimal(r.GetValue(9)),
                    BuchungsBetragEW = r.IsDBNull(10) ? 0m : Convert.ToDecimal(r.GetValue(10)),
                    Attribut = r.IsDBNull(11) ? 0 : Convert.ToInt32(r.GetValue(11))
                };
            }
            ReadUserFields(_man, Buchung, tan);
            // the loaded booking is handed to the add-ons (BuchungLoad), as the booking automat does
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Fire(new GarritixContextBuchungTan(_man, Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.BuchungLoad, Buchung, tan));
            using (var cmd = Command(_man, "SELECT Kostenstelle, Kostentraeger, Betrag, BetragEW FROM ELBELORKostenbuchungen WHERE Mandant = @m AND Tan = @t", new (string, object)[] { ("m", _man.Id), ("t", tan) }))
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                {
                    var k = Buchung.KostenBuchungenSoll.Add();
                    k.KostenstellenNummer = r.IsDBNull(0) ? null : r.GetValue(0).ToString();
                    k.KostentraegerNummer = r.IsDBNull(1) ? null : r.GetValue(1).ToString();
                    k.Betrag = r.IsDBNull(2) ? 0m : Convert.ToDecimal(r.GetValue(2));
                    k.BetragEW = r.IsDBNull(3) ? 0m : Convert.ToDecimal(r.GetValue(3));
                }
            return true;
        }

        /// <summary>Writes the reversal of booking <paramref name="tan"/> (debit and credit swapped) in the given period, journal and
        /// dates under a new Tan and returns it; 0 when the booking is not saved.</summary>
        public int Reverse(int tan, int sitzungsHandle, int periode, short journal, DateTime belegDatum, DateTime buchungsDatum, string belegNummer)
        {
            var t = new Transaktion(_man);
            if (!t.Load(tan)) return 0;
            var b = t.Buchung;
            var soll = b.KontoSoll;
            b.KontoSoll = b.KontoHaben;
            b.KontoHaben = soll;
            b.SitzungsHandle = sitzungsHandle;
            b.Periode = periode;
            b.Journal = journal;
            b.BelegDatum = belegDatum;
            b.BuchungsDatum = buchungsDatum;
            b.BelegNummer = belegNummer;
            return Write(_man, b);
        }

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
            Exec(man, "INSERT INTO ELBELORBuchungserfassung (Mandant, Tan, SitzungsHandle, Journal, Periode, BelegDatum, BuchungsDatum, BelegNummer, BuchungsText, KontoSoll, KontoHaben, Betrag, BetragEW, Attribut) VALUES (@m, @t, @s, @j, @p, @bd, @d, @n, @x, @ks, @kh, @b, @bew, @a)",
                ("m", man.Id), ("t", tan), ("s", b.SitzungsHandle), ("j", b.Journal), ("p", b.Periode), ("bd", b.BelegDatum), ("d", b.BuchungsDatum), ("n", b.BelegNummer), ("x", b.BuchungsText),
                ("ks", b.KontoSoll?.Kontonummer), ("kh", b.KontoHaben?.Kontonummer), ("b", b.BuchungsBetrag), ("bew", b.BuchungsBetragEW), ("a", b.Attribut));
            foreach (var f in b.UserProperties.Where(f => f.Name.StartsWith("USER_", StringComparison.OrdinalIgnoreCase)))
                Exec(man, "UPDATE ELBELORBuchungserfassung SET " + f.Name + " = @v WHERE Mandant = @m AND Tan = @t", ("v", f.Value ?? DBNull.Value), ("m", man.Id), ("t", tan));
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
            if (Convert.ToInt32(Scalar(_man, "SELECT COUNT(*) FROM ELBELORBuchungserfassung WHERE Mandant = @m AND Tan = @t", ("m", _man.Id), ("t", tan))) > 0) return true;
            _man.ApplicationStateInfo.AppendError(1201, "Buchung " + tan + " nicht gespeichert.");
            return false;
        }

        public bool Delete(int tan)
        {
            if (!IsDeletable(tan)) return false;
            foreach (var t in new[] { "ELBELORKostenbuchungen", "ELBELOROffenePosten", "ELBELORBuchungserfassung" })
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
