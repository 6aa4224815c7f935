// Stand-in for the Renlarex host: a booking record of the booking entry (Renlarex.OfficeLine.Pelriro.Buchungserfassung.Buchungssatz):
// accounts, amounts, booking kind, cost bookings and open items; BuchungssatzSave writes it, Tan is its transaction number then.
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pelriro.Buchungserfassung
{
    public class Buchungssatz
    {
        internal Mandant Mandant { get; }

        public Buchungssatz(Mandant man, short jahr, int periode, bool istEB, bool istStorno, string waehrung, DateTime belegDatum, DateTime buchungsDatum, short journal)
        {
            Mandant = man;
            Jahr = jahr;
            Periode = periode;
            BelegDatum = belegDatum;
            BuchungsDatum = buchungsDatum;
            Journal = journal;
        }

        public short Jahr { get; set; }
        public int Periode { get; set; }
        public short Journal { get; set; }
        public int SitzungsHandle { get; set; }
        public DateTime BelegDatum { get; set; }
        public DateTime BuchungsDatum { get; set; }
        public string BelegNummer { get; set; }
        public string BuchungsText { get; set; }
        public Konto KontoSoll { get; private set; }
        public Konto KontoHaben { get; private set; }
        public string OPNummerSoll { get; private set; }
        public string OPNummerHaben { get; private set; }
        public BuchungssatzBetrag BuchungsBetrag { get; } = new BuchungssatzBetrag();
        public BuchungssatzBuchungsart Buchungsart { get; } = new BuchungssatzBuchungsart();
        public BuchungssatzKostenBuchungen KostenBuchungenSoll { get; } = new BuchungssatzKostenBuchungen();
        public BuchungssatzOPPositionen OPPositionen { get; } = new BuchungssatzOPPositionen();
        public int Tan { get; internal set; }

        /// <summary>Sets the debit account (null when it does not exist).</summary>
        public void SetKontoSoll(string kontonummer, KontoType typ, bool pruefen, string opNummer)
        {
            KontoSoll = Mandant.KontenManager.GetKonto(kontonummer, (short)typ);
            OPNummerSoll = opNummer;
        }

        public void SetKontoHaben(string kontonummer, KontoType typ, bool pruefen, string opNummer)
        {
            KontoHaben = Mandant.KontenManager.GetKonto(kontonummer, (short)typ);
            OPNummerHaben = opNummer;
        }
    }

    public class BuchungssatzBetrag
    {
        public decimal Betrag { get; set; }
        public decimal BetragEW { get; set; }
    }

    public class BuchungssatzBuchungsart
    {
        public int Attribut { get; set; }
    }

    public class BuchungssatzKostenBuchungen : List<Renlarex.OfficeLine.Pelriro.Buchungsautomat.Kostenbuchung>
    {
        public void Add(string kostenstelle, string kostentraeger, decimal betrag, bool istProzent)
            => Add(new Renlarex.OfficeLine.Pelriro.Buchungsautomat.Kostenbuchung { KostenstellenNummer = kostenstelle, KostentraegerNummer = kostentraeger, Betrag = betrag, BetragEW = betrag });
    }

    public class BuchungssatzOPPositionen : List<Renlarex.OfficeLine.Pelriro.Buchungsautomat.OPPosition>
    {
        public void AddOPAnlage(string opNummer, DateTime datum, decimal betrag)
            => Add(new Renlarex.OfficeLine.Pelriro.Buchungsautomat.OPPosition { OPNummer = opNummer, Datum = datum, Betrag = betrag });
    }
}
