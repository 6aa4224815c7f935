// Stand-in for the Renlarex host: the assignment of material serial numbers to the serial numbers of the produced
// article of a production order (Renlarex.OfficeLine.Pps.SernrZuordnung.SernrZuordnungEngine; AufrufModi is its call mode).
// The serial numbers come from the feedbacks (ELBELORPpsRueckmeldungenSerienNr: type 6 produced, type 2 material);
// the stand-in stores no assignments of its own, so a needed assignment is always reported as open.
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Pps.SernrZuordnung
{
    public class SernrZuordnungEngine
    {
        public enum AufrufModi
        {
            Rueckmeldung = 0,
            Fertigung_Fertigmeldung_loeschen = 1
        }

        private readonly Mandant _mandant;

        public SernrZuordnungEngine(Mandant mandant) { _mandant = mandant; }

        public bool ReadDone { get; private set; }
        public SernrZuordnungSeriennummernCollection Ursprung { get; } = new SernrZuordnungSeriennummernCollection();
        public SernrZuordnungSeriennummernCollection Ziel { get; } = new SernrZuordnungSeriennummernCollection();
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();
        public ApplicationStateInfo Warnings { get; } = new ApplicationStateInfo();

        /// <summary>An assignment is needed when the order has produced serial numbers and material serial numbers.</summary>
        public bool ZuordnungenErforderlich => Ursprung.Count > 0 && Ziel.Count > 0;

        public bool Read(int belegHandle, AufrufModi modus, int rueckmeldungsHandle)
        {
            Ursprung.Clear();
            Ziel.Clear();
            Errors.Clear();
            var sql = "SELECT R.RueckmeldungID, R.Typ, R.Artikelnummer, R.AuspraegungID, R.DatumZeitStart, S.Seriennummer "
                      + "FROM ELBELORPpsRueckmeldungen R INNER JOIN ELBELORPpsRueckmeldungenSerienNr S ON S.Mandant = R.Mandant AND S.RueckmeldungID = R.RueckmeldungID "
                      + "WHERE R.Mandant = " + _mandant.Id + " AND R.BelID = " + belegHandle + " AND R.Typ IN (2, 6)";
            using (var r = _mandant.MainDevice.GenericConnection.ExecuteReader(sql))
                while (r.Read())
                {
                    var item = new SernrZuordnungSeriennummerItem
                    {
                        RueckmeldungsHandle = r.GetInt32("RueckmeldungID"),
                        RueckmeldungTyp = r.GetInt16("Typ"),
                        Artikelnummer = r.GetString("Artikelnummer"),
                        AuspraegungsHandle = r.GetInt32("AuspraegungID"),
                        Datum = r.GetDateTime("DatumZeitStart"),
                        Seriennummer = r.GetString("Seriennummer"),
                        IstAktuelleRueckmeldung = r.GetInt32("RueckmeldungID") == rueckmeldungsHandle
                    };
                    item.Postype = item.RueckmeldungTyp == 6 ? SernrZuordnungSeriennummerItem.Postypes.Ursprung : SernrZuordnungSeriennummerItem.Postypes.Ziel;
                    (item.RueckmeldungTyp == 6 ? Ursprung : Ziel).Add(item);
                }
            ReadDone = true;
            return true;
        }

        /// <summary>Reports the open assignment (no assignments are stored by the stand-in).</summary>
        public bool Validate(bool silent)
        {
            Warnings.Clear();
            if (ZuordnungenErforderlich)
                Warnings.AppendWarning(49238, "Die Seriennummernzuordnung ist unvollständig: " + Ursprung.Count + " Seriennummern, " + Ziel.Count + " Material-Seriennummern ohne Zuordnung.");
            return Warnings.Count == 0;
        }

        /// <summary>Drops assignments of serial numbers that are no longer there; none are stored, so nothing to drop.</summary>
        public void Synchronize()
        {
        }

        public bool Save(bool withTransaction) => true;
    }
}
