/*
 * Changes a DisBestandItem and its batch list Chargen in place for the stock projection.
 * ClearVerfalle takes out the batches that expired before a date, together with their quantity.
 * AddMenge books a movement and hands withdrawals to Substruct, which takes them from the batches
 * in expiry order.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Disposition.Bestand
{
    static class BestandExtensions
    {
        /// <summary>
        /// Removes batches whose expiry date lies before the given date, subtracts their quantity
        /// from BestandBasis and returns them. A batch without an expiry date never expires and
        /// stays.
        /// </summary>
        public static IEnumerable<MHDVerfallItem> ClearVerfalle(this DisBestandItem item, DateTime date)
        {

            var verfalle = from charge in item.Chargen
                           where charge.Verfallsdatum.GetValueOrDefault(DateTime.MaxValue).Date < date.Date
                           select new MHDVerfallItem
                           {
                               Mandant = item.Mandant,
                               Artikelnummer = item.Artikelnummer,
                               AuspraegungID = item.AuspraegungID,
                               Standort = item.Standort,
                               Charge = charge.Charge,
                               Mhd = charge.Verfallsdatum.GetValueOrDefault(),
                               BestandVerfall = charge.BestandBasis.GetValueOrDefault()
                           };

            List<MHDVerfallItem> result = new List<MHDVerfallItem>();
            result.AddRange(verfalle);

            // verfalle is a deferred query, so Sum runs it again here. It must come before
            // RemoveAll, or no batch would match and nothing would be subtracted.
            item.BestandBasis -= verfalle.Sum(a => a.BestandVerfall);

            item.Chargen.RemoveAll(a => a.Verfallsdatum.GetValueOrDefault(DateTime.MaxValue).Date < date.Date);

            return result;
        }

        public static LagerbestandZukunftItem AddMenge(this DisBestandItem item, DateTime date, decimal menge)
        {
            item.BestandBasis += menge;
            //Nur bei Minuswerten (= Entnahmen)
            if (menge < 0m && item.Chargen.Any())
            {
                item.Chargen.Substruct(menge);
            }

            return new LagerbestandZukunftItem
            {
                Artikelnummer = item.Artikelnummer,
                AuspraegungID = item.AuspraegungID,
                Standort = item.Standort,
                Datum = date,

                MengeBasis = item.BestandBasis,
            };
        }

        static void Substruct(this List<DisBestandChargeItem> chargeItems, decimal menge)
        {
            //alle abziehen
            menge = Math.Abs(menge);

            // OrderBy puts batches without a Verfallsdatum first, then the earliest expiry.
            // Example: batches of 5 and 10 and a withdrawal of -8 leave the first at 0 and the
            // second at 7.
            foreach (var c in chargeItems.OrderBy(a => a.Verfallsdatum))
            {
                decimal abzug = c.BestandBasis.GetValueOrDefault() > menge ? menge : c.BestandBasis.GetValueOrDefault();
                c.BestandBasis -= abzug;
                menge -= abzug;

                if (menge <= 0m) break;
            }
            // Emptied batches leave the list. A withdrawal larger than all batches together
            // empties and removes every one, and the excess shows only in BestandBasis.
            chargeItems.RemoveAll(a => a.BestandBasis.GetValueOrDefault() <= 0m);
        }
    }
}
