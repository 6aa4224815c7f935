/*
 * Holds a shift change setup and its weekly rhythm, and finds the rhythm entry that applies to a
 * shift or to a point in time. An entry matches when its Wochentag equals the weekday or is -1,
 * which matches every day. Each lookup returns the Clone of the matching entry, with Uhrzeit moved
 * onto the date that was looked up.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.RENROZO
{
    public class SchichtwechselItem
    {
        public int SchichtwechselID { get; set; }
        public short Mandant { get; set; }
        public bool? MitGesamtfertigmeldung { get; set; }
        public bool? MitUebergabebeleg { get; set; }
        public short? UebergabebelegAnsicht { get; set; }
        public string UebergabebelegDrucker { get; set; }
        public bool? MitNichtGescanntePaletten { get; set; }
        public bool? MitNichtVerarbeitetePaletten { get; set; }
        public bool? MitKommPaletten { get; set; }
        public short? Toleranz { get; set; }
        public string Matchcode { get; set; }

        public DateTime? GueltigVon { get; set; }
        public DateTime? GueltigBis { get; set; }

        [SqlIgnoreProperty]
        public List<SchichtwechselRhythmusItem> Rhythmus { get; } = new List<SchichtwechselRhythmusItem>();

        public SchichtwechselRhythmusItem GetActuallyRhythmusItem(ProduktionSchichtItem produktionSchichtItem)
        {
            if (produktionSchichtItem == null)
                return null;

            // Nach wochentag und Zeit aufsteigend sortiert, neuer Tag dann Zeit zurücksetzen
            var sortedRhythmusList = Rhythmus.Where(r => r.Wochentag == (int)produktionSchichtItem.Beginn.DayOfWeek || r.Wochentag == -1).OrderByDescending(r => r.Wochentag).OrderBy(r => r.Uhrzeit);

            // Wenn Rest tag gefunden, immer die ältere
            var sortedRhythmusListExactSchicht = sortedRhythmusList.Where(i => i.SchichtArt == produktionSchichtItem.SchichtArt && i.Schichtnummer == produktionSchichtItem.Schichtnummer).OrderBy(i => i.Uhrzeit);

            SchichtwechselRhythmusItem item = null;

            // Takes the last entry, in ascending Uhrzeit order, for the same shift kind and number
            // whose time of day is at or before the shift's begin. For example, entries at 06:00
            // and 14:00 with a begin at 14:30 give 14:00.
            if (sortedRhythmusListExactSchicht.Any(i => i.Uhrzeit.TimeOfDay <= produktionSchichtItem.Beginn.TimeOfDay))
                item = sortedRhythmusListExactSchicht.LastOrDefault(i => i.Uhrzeit.TimeOfDay <= produktionSchichtItem.Beginn.TimeOfDay)?.Clone();
            else
                item = sortedRhythmusListExactSchicht.FirstOrDefault(i => i.Uhrzeit.TimeOfDay <= produktionSchichtItem.Beginn.TimeOfDay)?.Clone();

            if (item == null) return null;

            // Keeps the entry's time of day but puts it on the shift's start date.
            item.Uhrzeit = produktionSchichtItem.Beginn.Date + item.Uhrzeit.TimeOfDay;

            return item;
        }

        public SchichtwechselRhythmusItem GetActuallyRhythmusItem(DateTime date)
        {
            // Nach wochentag und Zeit absteigend sortiert, neuer Tag dann Zeit zurücksetzen
            var sortedRhythmusList = Rhythmus.Where(r => r.Wochentag == (int)date.DayOfWeek || r.Wochentag == -1).OrderByDescending(r => r.Wochentag).OrderByDescending(r => r.Uhrzeit);

            // With no entry for this weekday and none for every day, the search stops here, which
            // also ends the stepping back below.
            if (sortedRhythmusList.Any() == false)
                return null;

            var item = sortedRhythmusList.FirstOrDefault(r => r.Uhrzeit.TimeOfDay <= date.TimeOfDay)?.Clone();

            // If no entry lies at or before this time of day, the search moves back to 23:59:59 of
            // the previous day. For example, Tuesday 05:00 with a first entry at 06:00 continues
            // on Monday and returns Monday's last entry.
            if (item != null)
                item.Uhrzeit = date.Date + item.Uhrzeit.TimeOfDay;
            else
                item = GetActuallyRhythmusItem(date.AddSeconds((date.TimeOfDay.TotalSeconds + 1) * -1));

            return item;
        }
    }
}
