using belnetor.Shared;
using System;
using System.Linq;
using System.Collections.Generic;
using System.Globalization;
using belnetor.Shared.Data;


namespace belnetor.RENROZO.Chargen
{
    public static class ChargeHelper
    {
        /// <summary>
        /// Formatiert die Chargennummer(n)
        /// Liest die Menge und die Nummer(n) aus
        /// Erstellt aus Nr + Menge ein String für z.B Werbungsmodul
        /// </summary>
        public static String ToChargenText(ChargePositionItemCollection chargen, Boolean useCurrentCulture)
        {
            return ToChargenText(chargen, ";", false, useCurrentCulture);
        }
        /// <summary>
        /// Formatiert die Chargennummer(n)
        /// Liest die Menge und die Nummer(n) aus
        /// Erstellt aus Nr + Menge ein String für z.B Werbungsmodul
        /// </summary>
        public static String ToChargenText(ChargePositionItemCollection chargen, string separator, Boolean includeEmptyChargen, Boolean useCurrentCulture)
        {
            List<String> strChargenN = new List<string>();

            // Quantities of equal batch numbers are summed. Zero positions are dropped unless
            // includeEmptyChargen is set.
            foreach (var d in chargen.Where(c => includeEmptyChargen || c.Menge != 0).GroupBy(c => c.Charge))
            {
                var myDec = d.Sum(c => c.Menge);

                // Whole sums are shown without decimals, e.g. "C1 (5)". Fractions use the chosen
                // culture, e.g. "C1 (2.5)" invariant.
                if (Math.Floor(myDec) == myDec)
                    strChargenN.Add($"{d.Key} ({(int)myDec})");
                else
                    strChargenN.Add(useCurrentCulture ? d.Key + " (" + myDec.ToString(CultureInfo.CurrentCulture) + ")" :
                                                        d.Key + " (" + myDec.ToString(CultureInfo.InvariantCulture) + ")");
            }

            // An empty list gives an empty string.
            string strChargen = String.Join(separator, strChargenN);
            return strChargen;

        }
    }
}
