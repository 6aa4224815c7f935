// Stand-in for the Renlarex host: price lookup (Renlarex.OfficeLine.Wawi.Basic.Preise): the purchase price is the supplier's
// price of the article (ELBELORArtikelLieferant).
using System;
using System.Globalization;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.Basic
{
    public static class Preise
    {
        /// <summary>The company setting (property 59200) for the calculated purchase price: 0 none, 1 the order's
        /// cost price, 2 the average purchase price.</summary>
        public const int PropertyPreispflegeKalkulatorischerEK = 59200;

        public static short PreispflegeKalkulatorischerEKPreis(Mandant mandant, string artikelnummer)
            => mandant.PropertyManager.GetShortValue(PropertyPreispflegeKalkulatorischerEK);

        public static bool GetEKEinzelpreis(Mandant man, string artikelnummer, int auspraegungId, string lieferant, decimal menge, ref decimal preis, ref decimal rabatt, ref int preiseinheit)
        {
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT Einzelpreis, Rabattsatz, PreiseinheitEK FROM ELBELORArtikelLieferant WHERE Mandant = @man AND Artikelnummer = @art AND AuspraegungID = @ausp AND Lieferant = @lief AND Einzelpreis IS NOT NULL";
                foreach (var (n, v) in new (string, object)[] { ("man", man.Id), ("art", artikelnummer), ("ausp", auspraegungId), ("lief", lieferant) })
                {
                    var p = cmd.CreateParameter();
                    p.ParameterName = n;
                    p.Value = v ?? DBNull.Value;
                    cmd.Parameters.Add(p);
                }
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read()) return false;
                    preis = Convert.ToDecimal(r.GetValue(0), CultureInfo.InvariantCulture);
                    rabatt = r.IsDBNull(1) ? 0m : Convert.ToDecimal(r.GetValue(1), CultureInfo.InvariantCulture);
                    preiseinheit = r.IsDBNull(2) ? 1 : Convert.ToInt32(r.GetValue(2), CultureInfo.InvariantCulture);
                    return true;
                }
            }
        }
    }
}
