// Missing own class of 074 (used by the PPS builders here and in 078): the production feedbacks
// to delete before a total finish message is booked again, keyed by their handle.
using System.Collections.Generic;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public class RueckmeldungenContainerToDelete
    {
        public Dictionary<int, Rueckmeldung> Rueckmeldungen { get; } = new Dictionary<int, Rueckmeldung>();

        public void AddRange(IEnumerable<Rueckmeldung> rueckmeldungen)
        {
            foreach (var rm in rueckmeldungen)
                Rueckmeldungen[rm.RueckmeldungsHandle] = rm;
        }
    }
}
