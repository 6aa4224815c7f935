/*
 * Holds one production order with an employee number and its time feedback entries, and derives
 * the running entry, its duration text and a paused flag from that list. CurrentRunningDuration
 * relies on GetRunningZeitRueckmeldung, which treats an entry as running when it has a start time
 * and no end time.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

public class FaBelegZeitItem
{
    public short Mandant { get; set; }
    public int BelId { get; set; }
    public string? Artikelnummer { get; set; }
    public int AuspraegungId { get; set; }
    public string? Matchcode { get; set; }
    public string? Projektnummer { get; set; }
    
    public string? Mitarbeiternummer { get; set; }

    public List<MdeRueckMeldungenItem>? MdeRueckmeldungen { get; set; }

    public string? CurrentRunningDuration
    {
        get
        {
            // A null list and a list with no open entry both give null.
            var laufendeMeldung = GetRunningZeitRueckmeldung;
            if (laufendeMeldung is null)
                return null;

            return laufendeMeldung.RunningDuration.ToReadableString();
        }
    }

    public bool IsPaused =>
        MdeRueckmeldungen is not null && MdeRueckmeldungen.Any(r => r.IsPaused);

    public MdeRueckMeldungenItem? GetRunningZeitRueckmeldung
    {
        get
        {
            if (MdeRueckmeldungen is null) return null;

            // Uses the start and end timestamps rather than an IsRunning flag, and takes the first
            // open entry if several exist.
            return MdeRueckmeldungen.FirstOrDefault(r => r.DatumZeitStart is not null && r.DatumZeitEnde is null);
        }
    }
}
