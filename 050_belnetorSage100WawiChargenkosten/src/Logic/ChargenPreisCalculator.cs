/*
 * Returns a storage unit price for an article variant and one batch, or the quantity-weighted mean
 * over several batches. Articles without batch requirement fall back to the article's last mean
 * purchase price, as does the collection overload when the storage configuration defines no
 * factor. Otherwise the stored PreisLager of each batch cost record is used.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.Chargenkosten.Logic
{
    public class ChargenPreisCalculator
    {
        public static decimal GetChargenEinzelPreisLager(Mandant man, string artikel, int auspraegungId, string charge)
        {
            ArtikelHelperOL ah = new ArtikelHelperOL(man, artikel, auspraegungId, null);
            var bc = BerechnungConfigData.GetConfig(man, ChargenkostenEnum.BerechnungConfigMode.Lager);
            if (ah.Chargenpflicht == 0)
                return ah.GetLetzterMEK();

            if (bc.AnyFactorDefined())
            {
                // A missing batch cost record yields 0, not the purchase price.
                var ck = ChargenKostenData.Get(man, artikel, auspraegungId, charge);
                return ck == null ? 0M : ck.PreisLager.GetValueOrDefault();
            }
            return ah.GetLetzterMEK();
        }

        public static decimal GetChargenEinzelPreisLager(Mandant man, string artikel, int auspraegungId, ChargenEintragCollection chargen)
        {
            if (chargen == null) throw new ArgumentNullException("chargen");
            var bc = BerechnungConfigData.GetConfig(man, ChargenkostenEnum.BerechnungConfigMode.Lager);

            ArtikelHelperOL ah = new ArtikelHelperOL(man, artikel, auspraegungId, null);
            if (!bc.AnyFactorDefined())
                return ah.GetLetzterMEK();
            if (ah.Chargenpflicht == 0)
                return ah.GetLetzterMEK();

            var summe = 0M;
            foreach (ChargenEintrag ce in chargen)
            {
                var ck = ChargenKostenData.Get(man, artikel, auspraegungId, ce.Charge);
                // Batches without a record add nothing to the sum, yet their quantity still counts
                // in the divisor.
                if (ck == null)
                    continue;
                summe += ck.PreisLager.GetValueOrDefault()*ce.Menge;
            }
            if (summe.Equals(0))
                return summe;
            // Batches 10 at 2.00 and 30 at 3.00 give 110 / 40 = 2.75, rounded to four decimals.
            return Math.Round((summe/chargen.Sum(c => c.Menge)), 4);
        }
    }
}
