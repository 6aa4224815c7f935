using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper
{
    /// <summary>
    /// Quick change of the analysis characteristics of articles (macro SchnellaenderungAnalyseArtikel).
    /// </summary>
    public static class AnalysenArtikelHelper
    {
        /// <summary>
        /// Gives the article (variant 0) the characteristic: a new active row when it has none, else the row kept; the
        /// flags "with document print" and "MDE" are set where a value is passed.
        /// </summary>
        public static void ArtikelAnalyseMerkmale(Mandant man, string artikelnummer, string merkmalId, string artikelMatchcode, string mitBelegdruck, string mitMde)
        {
            var conn = man.MainDevice.RealConnection();
            var trans = man.MainDevice.RealTransaction();
            var key = new { Mandant = man.Id, Artikelnummer = artikelnummer, MerkmalID = ConversionHelper.ToInt32(merkmalId) };
            if (conn.ExecuteScalar<int>("SELECT COUNT(*) FROM abaArtikelAnalysenMerkmale WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = 0 AND MerkmalID = @MerkmalID", key, trans) == 0)
            {
                conn.Execute("INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, AuspraegungID, MerkmalID, Aktiv) VALUES (@Mandant, @Artikelnummer, 0, @MerkmalID, -1)", key, trans);
                TraceLog.LogVerbose($"Analysenmerkmal {key.MerkmalID} dem Artikel {artikelnummer} ({artikelMatchcode}) zugeordnet");
            }
            if (!string.IsNullOrWhiteSpace(mitBelegdruck))
                conn.Execute("UPDATE abaArtikelAnalysenMerkmale SET MitBelegdruck = @Wert WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = 0 AND MerkmalID = @MerkmalID",
                    new { Wert = ConversionHelper.ToDBBoolean(ConversionHelper.ToBoolean(mitBelegdruck)), key.Mandant, key.Artikelnummer, key.MerkmalID }, trans);
            if (!string.IsNullOrWhiteSpace(mitMde))
                conn.Execute("UPDATE abaArtikelAnalysenMerkmale SET MDE = @Wert WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = 0 AND MerkmalID = @MerkmalID",
                    new { Wert = ConversionHelper.ToDBBoolean(ConversionHelper.ToBoolean(mitMde)), key.Mandant, key.Artikelnummer, key.MerkmalID }, trans);
        }
    }
}
