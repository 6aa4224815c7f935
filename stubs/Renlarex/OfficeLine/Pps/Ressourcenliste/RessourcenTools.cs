// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenTools: choice of an article's
// production variant (ELBELORPpsRessourcenKopf).
using System.Collections.Generic;
using System.Globalization;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pps.Ressourcenliste
{
    public static class RessourcenTools
    {
        /// <summary>The variant to produce <paramref name="menge"/> with: the first released one (Status G or S) of the
        /// article (of its characteristic when <paramref name="mitAuspraegung"/>) whose lot size range (LosVon…LosBis,
        /// 0 = open) holds the quantity; <paramref name="vorgabe"/> when there is none.</summary>
        public static string VarianteMenge(Mandant man, string artikelnummer, decimal menge) => VarianteMenge(man, artikelnummer, menge, 0, false, string.Empty);
        public static string VarianteMenge(Mandant man, string artikelnummer, decimal menge, int auspraegungsHandle, bool mitAuspraegung) => VarianteMenge(man, artikelnummer, menge, auspraegungsHandle, mitAuspraegung, string.Empty);

        public static string VarianteMenge(Mandant man, string artikelnummer, decimal menge, int auspraegungsHandle, bool mitAuspraegung, string vorgabe)
        {
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(
                "SELECT TOP 1 Variante FROM ELBELORPpsRessourcenKopf WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND [Status] IN ('G', 'S')"
                + (mitAuspraegung ? " AND AuspraegungID = @AuspraegungID" : "")
                + " AND ISNULL(LosVon, 0) <= @Menge AND (ISNULL(LosBis, 0) = 0 OR LosBis >= @Menge) ORDER BY Variante");
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
            if (mitAuspraegung) cmd.AppendInParameter("AuspraegungID", typeof(int), auspraegungsHandle);
            cmd.AppendInParameter("Menge", typeof(decimal), menge);
            var v = cmd.ExecuteScalar();
            return v == null || v is System.DBNull ? vorgabe : v.ToString();
        }

        /// <summary>The number a new variant of the article gets: one above its highest numeric variant, 1 for the first.</summary>
        public static int VarianteNaechste(Mandant man, string artikelnummer) => Naechste(man, artikelnummer, null);
        public static int VarianteNaechste(Mandant man, string artikelnummer, int auspraegungsHandle) => Naechste(man, artikelnummer, auspraegungsHandle);

        private static int Naechste(Mandant man, string artikelnummer, int? auspraegungsHandle)
        {
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT Variante FROM ELBELORPpsRessourcenKopf WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer"
                                                                           + (auspraegungsHandle.HasValue ? " AND AuspraegungID = @AuspraegungID" : ""));
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("Artikelnummer", typeof(string), artikelnummer);
            if (auspraegungsHandle.HasValue) cmd.AppendInParameter("AuspraegungID", typeof(int), auspraegungsHandle.Value);
            int max = 0;
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                    if (int.TryParse(r.GetString("Variante"), NumberStyles.Integer, CultureInfo.InvariantCulture, out var n) && n > max) max = n;
            return max + 1;
        }
    }
}
