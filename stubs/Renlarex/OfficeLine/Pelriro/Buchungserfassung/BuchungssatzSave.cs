// Stand-in for the Renlarex host: saving a booking record (Renlarex.OfficeLine.Pelriro.Buchungserfassung.BuchungssatzSave):
// SaveNew writes it as the booking automat does (ELBELORBuchungserfassung …) and sets its Tan; a missing account throws.
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;

namespace Renlarex.OfficeLine.Pelriro.Buchungserfassung
{
    public class BuchungssatzSave
    {
        private readonly Mandant _man;
        private readonly int _sitzungsHandle;
        private readonly DateTime _buchungsDatum;

        public BuchungssatzSave(Mandant man, int sitzungsHandle, DateTime buchungsDatum)
        {
            _man = man;
            _sitzungsHandle = sitzungsHandle;
            _buchungsDatum = buchungsDatum;
        }

        public void SaveNew(Buchungssatz satz, bool mitPruefung)
        {
            if (satz.KontoSoll == null || satz.KontoHaben == null)
                throw new Renlarex.OfficeLine.Shared.OfficeLineException("Soll- oder Habenkonto ist nicht angelegt.");
            var b = new Buchung
            {
                Journal = satz.Journal, Periode = satz.Periode, SitzungsHandle = _sitzungsHandle, KontoSoll = satz.KontoSoll, KontoHaben = satz.KontoHaben,
                BelegDatum = satz.BelegDatum, BuchungsDatum = _buchungsDatum, BelegNummer = satz.BelegNummer, BuchungsText = satz.BuchungsText,
                BuchungsBetrag = satz.BuchungsBetrag.Betrag, BuchungsBetragEW = satz.BuchungsBetrag.BetragEW, Attribut = satz.Buchungsart.Attribut
            };
            b.KostenBuchungenSoll.AddRange(satz.KostenBuchungenSoll);
            foreach (var o in satz.OPPositionen)
            {
                o.KontokorrentNummer = satz.KontoHaben.Typ == (short)KontoType.Konto ? satz.KontoHaben.Kontonummer : satz.KontoSoll.Kontonummer;
                o.KontoTyp = (short)KontoType.Konto;
                b.OPPositionen.Add(o);
            }
            satz.Tan = Transaktion.Write(_man, b);
        }
    }
}
