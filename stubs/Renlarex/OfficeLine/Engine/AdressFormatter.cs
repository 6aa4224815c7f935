// Stand-in for the Renlarex host: formats a postal address (AdressManager.AdressFormatter). The stand-in knows one
// layout for every format number: the non-empty name lines and the street, then "country-postcode town", one per line.
using System;
using System.Linq;

namespace Renlarex.OfficeLine.Engine
{
    public class AdressFormatter
    {
        public string Format(short format, string anrede, string name1, string name2, string zusatz, string strasse, string land, string plz, string ort)
        {
            var ortZeile = string.Join(" ", new[] { string.Join("-", new[] { land, plz }.Where(s => !string.IsNullOrWhiteSpace(s))), ort }.Where(s => !string.IsNullOrWhiteSpace(s)));
            return string.Join(Environment.NewLine, new[] { anrede, name1, name2, zusatz, strasse, ortZeile }.Where(s => !string.IsNullOrWhiteSpace(s)));
        }
    }
}
