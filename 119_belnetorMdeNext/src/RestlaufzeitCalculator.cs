/*
 * Computes a cutoff date for a batch by moving its production date forward or its expiry date back
 * by a number of days. The article's USER_Verweildauer fields set the direction and the duration
 * of each stage. The RestlaufzeitMode decides how many stages are added up, or loads a
 * customer-specific minimum through ArtikelDataProvider.
 */
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.DataProviders;
using System;
using System.Threading.Tasks;

namespace belnetor.Mde.Next
{
    public static class RestlaufzeitCalculator
    {
        public static async Task<DateTime?> GetLastLieferdate(RestlaufzeitMode mode, string kto, ArtikelItem artikel, DateTime? herstellungsDatum, DateTime? verfallsDatum)
        {
            // These modes skip the calculation and return the expiry date as it is, even when it
            // is null.
            if (mode == RestlaufzeitMode.None || mode == RestlaufzeitMode.Verfallsdatum)
                return verfallsDatum;

            var vMode = (ArtikelVerweildauerModus)artikel.UserDefinedFields["USER_VerweildauerModus"].GetValue<short>().GetValueOrDefault();

            if (vMode == ArtikelVerweildauerModus.None)
                return verfallsDatum;

            var hersteller = artikel.UserDefinedFields["USER_VerweildauerHersteller"].GetValue<int>();
            var zentrallager = artikel.UserDefinedFields["USER_VerweildauerZentrallager"].GetValue<int>();
            var verkaufsstelle = artikel.UserDefinedFields["USER_VerweildauerVerkaufsstelle"].GetValue<int>();
            var endverbraucher = artikel.UserDefinedFields["USER_VerweildauerEndverbraucher"].GetValue<int>();

            // Verweildauer counts forward from the production date, and every other active mode
            // counts back from expiry. For example, hersteller 10 plus zentrallager 5 under
            // VerweildauerZentrallager gives production plus 15 days, or expiry minus 15.
            int factor = vMode == ArtikelVerweildauerModus.Verweildauer ? 1 : -1;
            var date = vMode == ArtikelVerweildauerModus.Verweildauer ? herstellungsDatum : verfallsDatum;

            // This runs before the customer lookup, so a missing base date returns null for every
            // mode that reaches this point.
            if (date == null)
                return null;

            int days = 0;

            switch (mode)
            {
                case RestlaufzeitMode.None:
                case RestlaufzeitMode.Verfallsdatum:
                    return verfallsDatum;

                // Stages add up: each mode sums its own duration with all earlier ones, and an
                // unset duration counts as zero.
                case RestlaufzeitMode.VerweildauerHersteller:
                    days += hersteller.GetValueOrDefault();
                    break;

                case RestlaufzeitMode.VerweildauerZentrallager:
                    days += hersteller.GetValueOrDefault() + zentrallager.GetValueOrDefault();
                    break;

                case RestlaufzeitMode.VerweildauerVerkaufsstelle:
                    days += hersteller.GetValueOrDefault() + zentrallager.GetValueOrDefault() + verkaufsstelle.GetValueOrDefault();
                    break;

                case RestlaufzeitMode.VerweildauerEndverbraucher:
                    days += hersteller.GetValueOrDefault() + zentrallager.GetValueOrDefault() + verkaufsstelle.GetValueOrDefault() + endverbraucher.GetValueOrDefault();
                    break;

                // Uses MinRestlaufzeit for this account, article and group instead of the stage
                // sum, and keeps the direction factor. When no entry is found, the expiry date is
                // returned.
                case RestlaufzeitMode.Kundenspezifisch:
                    var item = await new ArtikelDataProvider(null).GetKundenRestlaufzeit(kto, artikel.Artikelnummer, artikel.Artikelgruppe);
                    if (item == null) return verfallsDatum;
                    days = item.MinRestlaufzeit.GetValueOrDefault();
                    break;
            }

            return date.GetValueOrDefault().AddDays(days * factor);
        }
    }
}
