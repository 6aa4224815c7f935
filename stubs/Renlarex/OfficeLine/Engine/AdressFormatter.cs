// Stand-in for the Renlarex host: the address formatter (AdressManager.AdressFormatter). It lays an address out as
// the host's German layout does: name lines, street or PO box, postcode and town, the country last when given.
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Data.Entities.Main;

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

        /// <summary>An address row of ELBELORAdressen (Name1, Name2, addition, street, postcode and town, the country when
        /// <paramref name="mitLand"/>), one line each.</summary>
        public string Format(short formatType, AdressenItem adresse, bool mitLand)
        {
            if (adresse == null) return string.Empty;
            var ort = string.Join(" ", new[] { adresse.LieferPLZ, adresse.LieferOrt }.Where(s => !string.IsNullOrWhiteSpace(s)));
            var lines = new[] { adresse.Name1, adresse.Name2, adresse.LieferZusatz, adresse.LieferStrasse, ort, mitLand ? adresse.LieferLand : null };
            return string.Join(Environment.NewLine, lines.Where(s => !string.IsNullOrWhiteSpace(s)));
        }

        /// <summary>The delivery address of an address record, with its country when one is set.</summary>
        public string Format(Renlarex.OfficeLine.Data.Entities.Main.AdressenItem adresse) =>
            Format(0, adresse.Anrede, adresse.Name1, adresse.Name2, null, adresse.LieferZusatz, adresse.LieferStrasse, adresse.LieferLand,
                   adresse.LieferPLZ, adresse.LieferOrt, !string.IsNullOrWhiteSpace(adresse.LieferLand));
    }
}
