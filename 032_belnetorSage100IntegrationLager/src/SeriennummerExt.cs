/*
 * Copies serial-number entries and compares them by serial number after ToLower, so "ab1" and
 * "AB1" count as equal.
 */
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;

namespace belnetor.Sage100.Integration.Lager
{
    public static class SeriennummerExt
    {
        public static SeriennummernEintragCollection Clone(this SeriennummernEintragCollection serien)
        {
            var ret = new SeriennummernEintragCollection();
            ret.AddRange(serien.Select(s => s.Clone()));
            return ret;
        }

        public static SeriennummernEintrag Clone(this SeriennummernEintrag serien)
        {
            return new SeriennummernEintrag()
            {
                Seriennummer = serien.Seriennummer
            };
        }

        /// <summary>
        /// Returns false when equalTo is null; case differences in the serial number are ignored.
        /// </summary>
        public static bool IsEqualtTo(this SeriennummernEintrag sn, SeriennummernEintrag equalTo)
        {
            if (equalTo == null) return false;

            return sn.Seriennummer.ToLower() == equalTo.Seriennummer.ToLower();
        }

        /// <summary>
        /// Walks seriennummern2 and adds the matching entry object from the first collection, not a
        /// copy. The result therefore follows the second collection's order and repeats an entry
        /// when the second collection holds a serial twice.
        /// </summary>
        public static SeriennummernEintragCollection GetIntersection(this SeriennummernEintragCollection seriennummern, SeriennummernEintragCollection seriennummern2)
        {
            var ret = new SeriennummernEintragCollection();
            foreach(var sn2 in seriennummern2)
            {
                var sn = seriennummern.FirstOrDefault(s => s.Seriennummer.ToLower() == sn2.Seriennummer.ToLower());
                if (sn != null) ret.Add(sn);
            }
            return ret;
        }
    }
}
