// Stand-in for the Renlarex host: article prices for production (Renlarex.OfficeLine.Pps.WawiFct.Preise).
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pps.WawiFct
{
    public static class Preise
    {
        /// <summary>The company setting (property 59200) for the calculated purchase price: 0 none, 1 the order's
        /// cost price, 2 the average purchase price.</summary>
        public const int PropertyPreispflegeKalkulatorischerEK = 59200;

        /// <summary>The purchase price of an article from the supplier (ELBELORArtikelLieferant): unit price, discount
        /// percent and price unit (1, 10, 100, ...: the price is divided by 10^(unit - 1)).</summary>
        public static void GetEKEinzelpreis(Mandant mandant, string artikelnummer, int auspraegungsHandle, string lieferant, decimal menge,
                                            ref decimal einzelpreis, ref decimal rabattProzent, ref int preiseinheit)
        {
            var where = "Mandant = " + mandant.Id + " AND Artikelnummer = " + SqlStrings.ToSqlString(artikelnummer) + " AND Lieferant = " + SqlStrings.ToSqlString(lieferant)
                        + " AND AuspraegungID IN (0, " + auspraegungsHandle + ")";
            einzelpreis = mandant.MainDevice.Lookup.GetDecimal("Einzelpreis", "ELBELORArtikelLieferant", where, 0m);
            rabattProzent = mandant.MainDevice.Lookup.GetDecimal("Rabattsatz", "ELBELORArtikelLieferant", where, 0m);
            preiseinheit = Math.Max(1, mandant.MainDevice.Lookup.GetInt32("PreiseinheitEK", "ELBELORArtikelLieferant", where, 1));
        }

        public static short PreispflegeKalkulatorischerEKPreis(Mandant mandant, string artikelnummer)
            => mandant.PropertyManager.GetShortValue(PropertyPreispflegeKalkulatorischerEK);
    }
}
