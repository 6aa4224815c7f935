// Stand-in for the Renlarex host: formats an address for a document (Renlarex.OfficeLine.Engine.AdressManagement.AdressFormatter):
// the filled lines of ELBELORAdressen (Name1, Name2, street, postcode and town, country), one a line.
using System;
using System.Linq;
using Renlarex.OfficeLine.Data.Entities.Main;

namespace Renlarex.OfficeLine.Engine.AdressManagement
{
    public class AdressFormatter
    {
        /// <summary>The address as lines; <paramref name="formatType"/> and <paramref name="mitLand"/> as the host takes them
        /// (the country line is left out when mitLand is false).</summary>
        public string Format(short formatType, AdressenItem adresse, bool mitLand)
        {
            if (adresse == null) return string.Empty;
            var ort = string.Join(" ", new[] { adresse.LieferPLZ, adresse.LieferOrt }.Where(s => !string.IsNullOrWhiteSpace(s)));
            var lines = new[] { adresse.Name1, adresse.Name2, adresse.LieferZusatz, adresse.LieferStrasse, ort, mitLand ? adresse.LieferLand : null };
            return string.Join(Environment.NewLine, lines.Where(s => !string.IsNullOrWhiteSpace(s)));
        }
    }
}
