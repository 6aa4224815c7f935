/*
 * Loads the display texts of one article variant from the view abavwArtikelVariantenTexte into a
 * flat ArtikelVariantenTexteItem. Get runs on the caller's connection and transaction and binds
 * the three key values as provider-neutral parameters. It reads at most the first row and copies
 * each column through ConversionHelper into the matching property. The item has no behaviour of
 * its own; callers read its properties after Get returns.
 */
using System.Data;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper
{
    /// <summary>
    /// Texts of an article variant (view abavwArtikelVariantenTexte) that the analysis heads show.
    /// </summary>
    public class ArtikelVariantenTexteItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string ArtikelBezeichnung1 { get; set; }
        public string ArtikelBezeichnung2 { get; set; }
        /// <summary>
        /// Nullable so that a NULL in the view stays null instead of becoming 0; Get checks DBNull
        /// itself for this column only.
        /// </summary>
        public short? ArtikelChargenpflicht { get; set; }
        public string ArtikelMatchcode { get; set; }
        public string Artikelgruppe { get; set; }
        public string ArtikelVariante { get; set; }
        public string ArtikelVariantenText { get; set; }
        public string ArtikelVariantenTextWithTitles { get; set; }
        /// <summary>
        /// Both variant IDs here are held as strings, filled through ConversionHelper.ToString,
        /// while AuspraegungID above is the int key.
        /// </summary>
        public string abaArtikelAuspraegungID { get; set; }
        public string OlArtikelAuspraegungID { get; set; }
    }

    /// <summary>
    /// Reads one row of abavwArtikelVariantenTexte; null when there is none.
    /// </summary>
    public static class ArtikelVariantenTexteData
    {
        /// <summary>
        /// The caller owns conn and trans: the method neither opens nor closes the connection and
        /// disposes only the command and reader it creates.
        /// </summary>
        public static ArtikelVariantenTexteItem Get(IDbConnection conn, IDbTransaction trans, short mandant, string artikelnummer, int auspraegungId)
        {
            using (var cmd = conn.CreateCommand())
            {
                // Enlisting the command in trans lets the read see the caller's uncommitted
                // writes; ADO.NET providers such as SqlClient also reject a command without it
                // while a local transaction is open.
                cmd.Transaction = trans;
                cmd.CommandText = "SELECT * FROM abavwArtikelVariantenTexte WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID";
                // Parameters are created through IDbCommand rather than a provider type, so the
                // provider infers each database type from the boxed short, string or int.
                foreach (var (name, value) in new (string, object)[] { ("@Mandant", mandant), ("@Artikelnummer", artikelnummer), ("@AuspraegungID", auspraegungId) })
                {
                    var p = cmd.CreateParameter();
                    p.ParameterName = name;
                    p.Value = value;
                    cmd.Parameters.Add(p);
                }
                using (var r = cmd.ExecuteReader())
                {
                    // Only the first row counts; any further rows for the same key are ignored.
                    if (!r.Read()) return null;
                    return new ArtikelVariantenTexteItem
                    {
                        Mandant = ConversionHelper.ToInt16(r["Mandant"]),
                        Artikelnummer = ConversionHelper.ToString(r["Artikelnummer"]),
                        AuspraegungID = ConversionHelper.ToInt32(r["AuspraegungID"]),
                        ArtikelBezeichnung1 = ConversionHelper.ToString(r["ArtikelBezeichnung1"]),
                        ArtikelBezeichnung2 = ConversionHelper.ToString(r["ArtikelBezeichnung2"]),
                        ArtikelChargenpflicht = r["ArtikelChargenpflicht"] is System.DBNull ? (short?)null : ConversionHelper.ToInt16(r["ArtikelChargenpflicht"]),
                        ArtikelMatchcode = ConversionHelper.ToString(r["ArtikelMatchcode"]),
                        Artikelgruppe = ConversionHelper.ToString(r["Artikelgruppe"]),
                        ArtikelVariante = ConversionHelper.ToString(r["ArtikelVariante"]),
                        ArtikelVariantenText = ConversionHelper.ToString(r["ArtikelVariantenText"]),
                        ArtikelVariantenTextWithTitles = ConversionHelper.ToString(r["ArtikelVariantenTextWithTitles"]),
                        abaArtikelAuspraegungID = ConversionHelper.ToString(r["abaArtikelAuspraegungID"]),
                        OlArtikelAuspraegungID = ConversionHelper.ToString(r["OlArtikelAuspraegungID"])
                    };
                }
            }
        }
    }
}
