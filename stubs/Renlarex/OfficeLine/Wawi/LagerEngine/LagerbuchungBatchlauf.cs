// Stand-in for the Renlarex host: the batch run of stock movements, collected and then saved together
// (Renlarex.OfficeLine.Wawi.LagerEngine.LagerbuchungBatchlauf).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerbuchungBatchlauf
    {
        private readonly Dictionary<LagerplatzBuchung, Tuple<LagerJob, Lagerplatz, Lagerplatz>> _entries = new Dictionary<LagerplatzBuchung, Tuple<LagerJob, Lagerplatz, Lagerplatz>>();

        public List<LagerplatzBuchung> Lagerbuchungen { get; } = new List<LagerplatzBuchung>();
        /// <summary>The date of the movement log of the run (the latest movement date saved).</summary>
        public DateTime LagerBewegungProtokollDatum { get; private set; }

        public void Initialize(bool a, bool b, bool c, bool d)
        {
            Lagerbuchungen.Clear();
            _entries.Clear();
        }

        /// <summary>Collects a checked booking with its job and bins.</summary>
        public void Add(LagerJob job, LagerplatzBuchung buchung, Lagerplatz herkunft, Lagerplatz ziel, bool geprueft, bool entnahmeVerfahren)
        {
            Lagerbuchungen.Add(buchung);
            _entries[buchung] = Tuple.Create(job, herkunft, ziel);
        }

        /// <summary>Saves every collected booking not saved yet (already checked, so without a second stock check);
        /// false when one fails (its Errors tell why).</summary>
        public bool SaveBatch(bool a, bool b, bool c)
        {
            var ok = true;
            foreach (var buchung in Lagerbuchungen)
            {
                if (buchung.IstGespeichert) continue;
                var e = _entries[buchung];
                if (!buchung.Save(e.Item2, e.Item3, e.Item1, true, false, true, false, false)) ok = false;
                else if (buchung.Bewegungsdatum > LagerBewegungProtokollDatum) LagerBewegungProtokollDatum = buchung.Bewegungsdatum;
            }
            return ok;
        }
    }
}
