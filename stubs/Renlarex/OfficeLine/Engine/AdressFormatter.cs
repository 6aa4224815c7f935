// Stand-in for the Renlarex host: the address formatter (AdressManager.AdressFormatter). It lays an address out as
// the host's German layout does: name lines, street or PO box, postcode and town, the country last when given.
using System.Collections.Generic;
using System.Linq;

namespace Renlarex.OfficeLine.Engine
{
    public class AdressFormatter
    {
        /// <summary>The address as lines joined by a line break; empty parts are left out.</summary>
        public string Format(short lines, string anrede, string name1, string name2, string name3, string zusatz, string strasse,
                             string land, string plz, string ort, bool mitLand)
        {
            var parts = new List<string> { anrede, name1, name2, name3, zusatz, strasse, ((plz ?? "") + " " + (ort ?? "")).Trim() };
            if (mitLand) parts.Add(land);
            return string.Join("\r\n", parts.Where(p => !string.IsNullOrWhiteSpace(p)));
        }

        /// <summary>The form without a third name line (the pallet labels, 095); the country is shown when given.</summary>
        public string Format(short lines, string anrede, string name1, string name2, string zusatz, string strasse, string land, string plz, string ort) =>
            Format(lines, anrede, name1, name2, null, zusatz, strasse, land, plz, ort, !string.IsNullOrWhiteSpace(land));
    }
}
