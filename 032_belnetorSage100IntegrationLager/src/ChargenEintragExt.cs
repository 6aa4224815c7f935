using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;

namespace belnetor.Sage100.Integration.Lager
{
    /// <summary>
    /// Extension methode für <see cref="ChargenEintrag"/>
    /// </summary>
    public static class ChargenEintragExt
    {
        /// <summary>
        /// Kopiert die angegebene Chargeninformation in eine neue Instanz
        /// </summary>
        /// <param name="charge"></param>
        /// <returns></returns>
        public static ChargenEintrag Clone(this ChargenEintrag charge)
        {
            // Produces a shallow copy of the five properties; BestandsHandle is kept so the clone
            // refers to the same stock entry.
            return new ChargenEintrag
            {
                Charge = charge.Charge,
                BestandsHandle = charge.BestandsHandle,
                Menge = charge.Menge,
                Verfallsdatum = charge.Verfallsdatum,
                Langtext = charge.Langtext
            };
        }
        /// <summary>
        /// Überprüft ob charge den equalTo gleicht
        /// </summary>
        /// <param name="charge"></param>
        /// <param name="equalTo"></param>
        /// <returns></returns>
        public static bool IsEqualtTo(this ChargenEintrag charge, ChargenEintrag equalTo)
        {
            if (equalTo == null)
                return false;

            // Compares the batch number case-insensitively but Langtext case-sensitively;
            // BestandsHandle is ignored. A null Charge on either side throws.
            return charge.Charge.ToLower() == equalTo.Charge.ToLower() &&
                    charge.Menge == equalTo.Menge &&
                    charge.Verfallsdatum == equalTo.Verfallsdatum &&
                    charge.Langtext == equalTo.Langtext;
        }
    }
}
