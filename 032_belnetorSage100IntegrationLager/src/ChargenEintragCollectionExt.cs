using belnetor.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Linq;

namespace belnetor.Sage100.Integration.Lager
{
    /// <summary>
    /// Extension methode für ChargenEintragCollection
    /// </summary>
    public static class ChargenEintragCollectionExt
    {
        /// <summary>
        /// Kopiert die Werte aus einer Collection in eine neue Instanz von Collection und gibt diese zurück.
        /// </summary>
        /// <param name="chargen"></param>
        /// <returns></returns>
        public static ChargenEintragCollection Clone(this ChargenEintragCollection chargen)
        {
            ChargenEintragCollection result = new ChargenEintragCollection();

            // Each entry is cloned, so changes to the result never affect the source entries.
            chargen.ForEach(c => result.Add(c.Clone()));

            return result;
        }
        /// <summary>
        /// Kopiert die Chargeninformation zu einer bereits existierenden Charge oder fügt die Chargeninformation
        /// zur Liste hinzu.
        /// </summary>
        /// <param name="chargen"></param>
        /// <param name="charge"></param>
        public static void Merge(this ChargenEintragCollection chargen, ChargenEintrag charge)
        {
            // Batch numbers match case-insensitively; a null Charge on either side throws.
            ChargenEintrag chg = chargen.FirstOrDefault(c => c.Charge.ToLower() == charge.Charge.ToLower());
            if (chg != null)
            {
                // Adds to the existing entry in place; e.g. A:5 merged with a:3 gives A:8. Other
                // fields of the existing entry are kept.
                chg.Menge += charge.Menge;
            }
            else
            {
                // A clone is added, so later merges never change the caller's entry.
                chargen.Add(charge.Clone());
            }
        }
        /// <summary>
        /// Übetragt mergeWith in chargen
        /// </summary>
        /// <param name="chargen"></param>
        /// <param name="mergeWith"></param>
        public static ChargenEintragCollection Merge(this ChargenEintragCollection chargen, ChargenEintragCollection mergeWith)
        {
            mergeWith.ForEach(c => Merge(chargen, c));
            return chargen;
        }
        /// <summary>
        /// Überprüft ob chargen derselben Chargen enthält wie equalTo
        /// </summary>
        /// <param name="chargen"></param>
        /// <param name="equalTo"></param>
        /// <returns></returns>
        public static bool IsEqualTo(this ChargenEintragCollection chargen, ChargenEintragCollection equalTo)
        {
            if (equalTo == null)
                return false;
            // The count check plus the one-way Any check treats duplicates loosely: {A:1, A:1}
            // equals {A:1, B:2} is false, but {A:1, A:1} equals {A:1, B:1} is also false only
            // because B has no match.
            if (chargen.Count != equalTo.Count)
                return false;
            foreach (ChargenEintrag charge in chargen)
            {
                if (!equalTo.Any(ch => ch.IsEqualtTo(charge)))
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Ermittelt den gemeinsamen Menge, welche chargenEintrag einher mit der Liste chargen
        /// </summary>
        /// <param name="chargen"></param>
        /// <param name="charge"></param>
        /// <returns></returns>
        public static ChargenEintrag GetIntersection(this ChargenEintragCollection chargen, ChargenEintrag charge)
        {
            // Returns a copy of the matching entry with Menge lowered to the minimum; e.g. stock 10
            // and requested 4 gives 4, while the stored entry keeps 10.
            ChargenEintrag chg = chargen.FirstOrDefault(c => c.Charge.ToLower() == charge.Charge.ToLower())?.Clone();
            if (chg == null)
                return null;
            chg.Menge = Math.Min(chg.Menge, charge.Menge);
            return chg;
        }
        /// <summary>
        /// Ermittelt den gemeinsamen Mengen zweischer Collections, welche Chargen haben
        /// </summary>
        /// <param name="chargen"></param>
        /// <param name="chargen1"></param>
        /// <returns></returns>
        public static ChargenEintragCollection GetIntersection(this ChargenEintragCollection chargen, ChargenEintragCollection chargen1)
        {
            // The result holds reduced copies of entries of chargen, which stay as they are.
            // Entries of chargen1 with no match are dropped.
            ChargenEintragCollection result = new ChargenEintragCollection();

            foreach (ChargenEintrag charge in chargen1)
            {
                ChargenEintrag intersect = GetIntersection(chargen, charge);
                if (intersect != null)
                    result.Add(intersect);
            }

            return result;
        }
        /// <summary>
        /// Gibt eine Liste mit ChargePositionItems zurück, welche via ZuweisenPositionenNachChargeNr zuweisbar ist
        /// </summary>
        /// <param name="chargen"></param>
        /// <returns></returns>
        public static ChargePositionItemCollection ToChargePositionItemCollection(this ChargenEintragCollection chargen)
        {
            ChargePositionItemCollection result = new ChargePositionItemCollection();

            foreach (ChargenEintrag charge in chargen)
                result.Add(new ChargePositionItem { Charge = charge.Charge, Menge = charge.Menge, Verfallsdatum = charge.Verfallsdatum, Langtext = charge.Langtext });

            return result;
        }
    }
}
