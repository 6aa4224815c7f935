/*
 * Groups the time feedback entries of one order for one Mitarbeiternummer and derives status from
 * them. GetRunningZeitRueckmeldung is a property, not a method, and picks the first entry that has
 * a start but no end. CurrentRunningDuration and IsRuesten read that entry and yield null and
 * false when none exists or the list is null.
 */
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    public class FaBelegZeitItem
    {
        public short Mandant { get; set; }
        public int BelId { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Matchcode { get; set; }
        public string Projektnummer { get; set; }
        public string Mitarbeiternummer { get; set; }
        public List<MdeRueckMeldungenItem> MdeRueckmeldungen { get; set; }

        public string CurrentRunningDuration
        {
            get
            {
                var running = GetRunningZeitRueckmeldung;
                return running?.RunningDuration.ToReadableString();
            }
        }

        public bool IsRuesten
        {
            get
            {
                var running = GetRunningZeitRueckmeldung;
                return running?.IstRuestenBool ?? false;
            }
        }


        public bool IsPaused
        {
            get
            {
                if (MdeRueckmeldungen == null) return false;
               
                // This checks every entry, not only the running one, so any paused entry makes the
                // result true.
                return MdeRueckmeldungen.Exists(r => r.IsPaused);
            }
        }


        public MdeRueckMeldungenItem GetRunningZeitRueckmeldung
        {
            get
            {
                if (MdeRueckmeldungen == null) return null;
                
                return MdeRueckmeldungen.Find(r=> r.DatumZeitStart != null && r.DatumZeitEnde == null);
            }
        }
    }
}
