// Stand-in for the Renlarex host: a booking session of the accounting (Renlarex.OfficeLine.Pelriro.Buchungsautomat.Sitzung),
// a row of ELBELORBuchungserfassungSitzungen (the table 108 looks its sessions up in); GetCurrentHandle reuses the open session of the same period and name or opens one.
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class Sitzung : IDisposable
    {
        private readonly Mandant _man;

        public Sitzung(Mandant man) { _man = man; }

        public int GetCurrentHandle(int periode, string bezeichnung, DateTime datum, int journal, int typ, string benutzer, bool anlegen, bool exklusiv)
        {
            var h = Convert.ToInt32(Transaktion.Scalar(_man, "SELECT COALESCE(MAX(Sitzung), 0) FROM ELBELORBuchungserfassungSitzungen WHERE Mandant = @m AND Periode = @p AND Bezeichnung = @b AND IstOffen = -1",
                ("m", _man.Id), ("p", periode), ("b", bezeichnung)));
            if (h > 0 || !anlegen) return h;
            h = _man.MainDevice.GetTan("Buchungssitzung", _man.Id);
            Transaktion.Exec(_man, "INSERT INTO ELBELORBuchungserfassungSitzungen (Mandant, Sitzung, Typ, Periode, Bezeichnung, Buchungsdatum, Datum, Journal, Benutzer, IstOffen) VALUES (@m, @h, @t, @p, @b, @d, @d, @j, @u, -1)",
                ("m", _man.Id), ("h", h), ("t", typ), ("p", periode), ("b", bezeichnung), ("d", datum), ("j", journal), ("u", benutzer));
            return h;
        }

        /// <summary>Opens a new session of the period and name.</summary>
        public int GetNewHandle(int periode, string bezeichnung, DateTime datum, int journal, int typ, string benutzer)
        {
            var h = _man.MainDevice.GetTan("Buchungssitzung", _man.Id);
            Transaktion.Exec(_man, "INSERT INTO ELBELORBuchungserfassungSitzungen (Mandant, Sitzung, Typ, Periode, Bezeichnung, Buchungsdatum, Datum, Journal, Benutzer, IstOffen) VALUES (@m, @h, @t, @p, @b, @d, @d, @j, @u, -1)",
                ("m", _man.Id), ("h", h), ("t", typ), ("p", periode), ("b", bezeichnung), ("d", datum), ("j", journal), ("u", benutzer));
            return h;
        }

        /// <summary>Opens a new session of the period and name (<paramref name="offen"/>: left open for further bookings).</summary>
        public int GetNewHandle(int periode, string bezeichnung, DateTime datum, int journal, int typ, string benutzer, bool offen)
        {
            var h = _man.MainDevice.GetTan("Buchungssitzung", _man.Id);
            Transaktion.Exec(_man, "INSERT INTO ELBELORBuchungserfassungSitzungen (Mandant, Sitzung, Typ, Periode, Bezeichnung, Buchungsdatum, Datum, Journal, Benutzer, IstOffen) VALUES (@m, @h, @t, @p, @b, @d, @d, @j, @u, @o)",
                ("m", _man.Id), ("h", h), ("t", typ), ("p", periode), ("b", bezeichnung), ("d", datum), ("j", journal), ("u", benutzer), ("o", offen ? -1 : 0));
            return h;
        }

        public void Dispose() { }
    }
}
