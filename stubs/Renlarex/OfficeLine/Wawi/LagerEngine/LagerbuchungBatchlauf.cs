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

        public void Add(LagerJob job, LagerplatzBuchung buchung, Lagerplatz quelle, Lagerplatz ziel, bool gepruef, bool entnahmeVerfahren)
        {
            Lagerbuchungen.Add(buchung);
            _entries[buchung] = Tuple.Create(job, quelle, ziel);
        }

        /// <summary>Saves every collected movement (each job once); false when one fails.</summary>
        public bool SaveBatch(bool a, bool b, bool c)
        {
            var ok = true;
            var jobs = new HashSet<LagerJob>();
            foreach (var buchung in Lagerbuchungen)
            {
                var e = _entries[buchung];
                try
                {
                    if (e.Item1 != null && jobs.Add(e.Item1)) e.Item1.SaveJob();
                    buchung.Save(e.Item1, e.Item2, e.Item3);
                    if (buchung.Bewegungsdatum > LagerBewegungProtokollDatum) LagerBewegungProtokollDatum = buchung.Bewegungsdatum;
                }
                catch (Exception ex)
                {
                    buchung.Errors.AppendException(ex);
                    ok = false;
                }
            }
            return ok;
        }
    }
}
