// Stand-in for the Renlarex host: the booking a Transaktion writes (Renlarex.OfficeLine.Pelriro.Buchungsautomat.Buchung)
// with its cost bookings and open items.
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class Buchung
    {
        public short Journal { get; set; }
        public short Status { get; set; }
        public string Wkz { get; set; }
        public int Periode { get; set; }
        public int SitzungsHandle { get; set; }
        public Konto KontoSoll { get; set; } = new Konto();
        public Konto KontoHaben { get; set; } = new Konto();
        public DateTime BelegDatum { get; set; }
        public DateTime BuchungsDatum { get; set; }
        public string BelegNummer { get; set; }
        public string BuchungsText { get; set; }
        public decimal BuchungsBetrag { get; set; }
        public decimal BuchungsBetragEW { get; set; }
        public int Attribut { get; set; }
        public KostenBuchungCollection KostenBuchungenSoll { get; } = new KostenBuchungCollection();
        public KostenBuchungCollection KostenBuchungenHaben { get; } = new KostenBuchungCollection();
        public AkzPositionCollection AkzPositionenSoll { get; } = new AkzPositionCollection();
        public AkzPositionCollection AkzPositionenHaben { get; } = new AkzPositionCollection();
        public string BuchungsMemo { get; set; } = string.Empty;
        public int AdressHandle { get; set; }
        public UserDefinedFieldCollection UserProperties { get; } = new UserDefinedFieldCollection();
        /// <summary>Objects add-ons keep with the booking while it is worked on.</summary>
        public Dictionary<string, object> GarritixProperties { get; } = new Dictionary<string, object>();
        public OPPositionCollection OPPositionen { get; } = new OPPositionCollection();
    }

    public class Kostenbuchung
    {
        public decimal Betrag { get; set; }
        public decimal BetragEW { get; set; }
        public string KostenstellenNummer { get; set; }
        public string KostentraegerNummer { get; set; }
    }

    public class KostenBuchungCollection : List<Kostenbuchung>
    {
        public Kostenbuchung Add() { var k = new Kostenbuchung(); Add(k); return k; }
    }

    /// <summary>An assignment of a booking amount to a key (Akz).</summary>
    public class AkzPosition
    {
        public string Akz { get; set; }
        public decimal Betrag { get; set; }
        public string Wkz { get; set; }
    }

    public class AkzPositionCollection : List<AkzPosition>
    {
        public AkzPosition Add() { var a = new AkzPosition(); Add(a); return a; }
    }

    public class OPPosition
    {
        public decimal Betrag { get; set; }
        public string KontokorrentNummer { get; set; }
        public short KontoTyp { get; set; }
        public string OPNummer { get; set; }
        public DateTime Datum { get; set; }
    }

    public class OPPositionCollection : List<OPPosition>
    {
        public OPPosition Add() { var o = new OPPosition(); Add(o); return o; }
    }
}
