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

        /// <summary>The same with a position's price unit (048 passes <c>BelegPosition.Preiseinheit</c>).</summary>
        public static bool GetEKEinzelpreis(Mandant man, string artikelnummer, int auspraegungId, string lieferant, decimal menge, ref decimal preis, ref decimal rabatt, ref short preiseinheit)
        {
            int pe = preiseinheit;
            var found = GetEKEinzelpreis(man, artikelnummer, auspraegungId, lieferant, menge, ref preis, ref rabatt, ref pe);
            preiseinheit = (short)pe;
            return found;
        }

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

        /// <summary>Sales price of the article for the customer's price list (ELBELORKontokorrent.Preisliste) at the quantity
        /// tier (ELBELORVKPreise: highest AbMenge not above the quantity, valid on the date); without a row for that list, the
        /// lowest list that has one. False when there is none.</summary>
        public static bool GetVKEinzelpreis(Mandant man, string artikelnummer, int auspraegungId, string konto, DateTime datum, decimal menge,
            ref decimal preis, ref int preisliste, ref string wkz, bool mitZuschlagsartikel, ref bool istPauschal, ref short nachkommastellen)
        {
            var kundenListe = Convert.ToInt32(Scalar(man, "SELECT COALESCE(MAX(Preisliste), 0) FROM ELBELORKontokorrent WHERE Mandant = @man AND Kto = @kto", ("man", man.Id), ("kto", konto)), CultureInfo.InvariantCulture);
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT Preisliste, Einzelpreis, Wkz FROM ELBELORVKPreise WHERE Mandant = @man AND Artikelnummer = @art AND AuspraegungID = @ausp AND AbMenge <= @menge "
                    + "AND (GueltigAb IS NULL OR GueltigAb <= @d) AND (GueltigBis IS NULL OR GueltigBis >= @d) ORDER BY CASE WHEN Preisliste = @liste THEN 0 ELSE 1 END, Preisliste, AbMenge DESC";
                foreach (var (n, v) in new (string, object)[] { ("man", man.Id), ("art", artikelnummer), ("ausp", auspraegungId), ("menge", menge), ("d", datum.Date), ("liste", kundenListe) })
                    Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, n, v ?? DBNull.Value);
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read()) return false;
                    preisliste = Convert.ToInt32(r.GetValue(0), CultureInfo.InvariantCulture);
                    preis = Convert.ToDecimal(r.GetValue(1), CultureInfo.InvariantCulture);
                    if (!r.IsDBNull(2)) wkz = r.GetString(2);
                    return true;
                }
            }
        }

        /// <summary>Discount rate of the article for the customer's discount list (ELBELORKontokorrent.Rabattliste) at the
        /// quantity tier (ELBELORVKRabatte). False when there is none.</summary>
        public static bool GetVKRabattsatz(Mandant man, string artikelnummer, int auspraegungId, string konto, DateTime datum, decimal menge,
            ref decimal rabattsatz, ref int rabattliste, ref bool istListeX)
        {
            var liste = Convert.ToInt32(Scalar(man, "SELECT COALESCE(MAX(Rabattliste), 0) FROM ELBELORKontokorrent WHERE Mandant = @man AND Kto = @kto", ("man", man.Id), ("kto", konto)), CultureInfo.InvariantCulture);
            var satz = Scalar(man, "SELECT Rabattsatz FROM ELBELORVKRabatte WHERE Mandant = @man AND Rabattliste = @liste AND Artikelnummer = @art AND AbMenge <= @menge ORDER BY AbMenge DESC LIMIT 1",
                ("man", man.Id), ("liste", liste), ("art", artikelnummer), ("menge", menge));
            if (satz == null || satz is DBNull) return false;
            rabattsatz = Convert.ToDecimal(satz, CultureInfo.InvariantCulture);
            rabattliste = liste;
            return true;
        }

        private static object Scalar(Mandant man, string sql, params (string, object)[] args)
        {
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = sql;
                foreach (var (n, v) in args) Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, n, v ?? DBNull.Value);
                return cmd.ExecuteScalar();
            }
        }
    }
}
