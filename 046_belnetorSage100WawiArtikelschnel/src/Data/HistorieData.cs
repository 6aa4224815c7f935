/*
 * Builds, stores and reads the history of one quick-entry session in
 * abaArtikelschnellerfassungHistorie. GetHistorieVK and GetHistorieEK query article positions of
 * source-flagged document types on one side, number them and stamp them with session, company and
 * entry type; Insert writes such rows. The Get overloads read a session's rows back, and Update
 * and the SavePositionMenge methods write only entered quantities, keyed by company, ConnID and
 * ID. The table's columns must match the properties of HistoriePositionen, because inserts and
 * sorting are built from them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Artikelschnellerfassung.abaEnum;
using belnetor.Artikelschnellerfassung.Entities;
using Dapper;

namespace belnetor.Artikelschnellerfassung.Data
{
    /// <summary>
    /// The history of a quick-entry session (abaArtikelschnellerfassungHistorie, one set of rows per ConnID): the article
    /// positions of the source document types of the last months, for an account and/or an article, and the quantities
    /// entered against them.
    /// </summary>
    public static class HistorieData
    {
        private const string Table = "abaArtikelschnellerfassungHistorie";

        /// <summary>
        /// Adding a property to HistoriePositionen adds it to every insert, so the table needs a
        /// column of that name.
        /// </summary>
        private static readonly string[] Columns = typeof(HistoriePositionen).GetProperties().Select(p => p.Name).ToArray();

        /// <summary>
        /// side is "VK" or "EK" and picks the KHK table set; an empty account or article number
        /// switches that filter off, and the variant is only compared together with the article
        /// number.
        /// </summary>
        private static string Source(string side) =>
            "SELECT b.BelID, bp.BelPosID, b.Belegkennzeichen, b.Belegart, b.Belegjahr, b.Belegnummer, b.Belegdatum, b.A0Empfaenger, b.A0Matchcode," +
            " bp.Artikelnummer, bp.AuspraegungID, a.Matchcode AS ArtikelMatchcode, bp.Bezeichnung1, bp.Menge, bp.MengeBasis, bp.Mengeneinheit," +
            " bp.MengeBasiseinheit, bp.Einzelpreis" +
            " FROM KHK" + side + "Belege b INNER JOIN KHK" + side + "BelegePositionen bp ON bp.Mandant = b.Mandant AND bp.BelID = b.BelID" +
            " INNER JOIN KHK" + side + "Belegarten ba ON ba.Kennzeichen = b.Belegkennzeichen AND ba.USER_ArtikelschnellerfassungQuelle = -1" +
            " INNER JOIN KHKArtikel a ON a.Mandant = bp.Mandant AND a.Artikelnummer = bp.Artikelnummer" +
            " WHERE b.Mandant = @Mandant AND b.Belegdatum >= @DatumAb AND (@Kto = '' OR b.A0Empfaenger = @Kto)" +
            " AND (@Artikelnummer = '' OR (bp.Artikelnummer = @Artikelnummer AND bp.AuspraegungID = @AuspraegungID))" +
            " ORDER BY b.Belegdatum DESC, b.BelID DESC, bp.BelPosID";

        private static IEnumerable<HistoriePositionen> GetHistorie(IDbConnection conn, IDbTransaction trans, short mandant, int connId, string side, int erfassungsart,
                                                                   string kto, string artikelnummer, int auspraegungId, int anzahlMonate)
        {
            // DatumAb is today minus the months, e.g. 12 months on 15 March reads documents dated
            // from 15 March of the previous year.
            var rows = conn.Query<HistoriePositionen>(Source(side), new
            {
                Mandant = mandant,
                DatumAb = DateTime.Today.AddMonths(-anzahlMonate),
                Kto = kto ?? string.Empty,
                Artikelnummer = artikelnummer ?? string.Empty,
                AuspraegungID = auspraegungId
            }, trans).ToList();
            // IDs run 1..n in the query's newest-first order and are unique only within a session.
            var id = 0;
            foreach (var r in rows)
            {
                r.ID = ++id;
                r.Mandant = mandant;
                r.ConnID = connId;
                // 4000 for the sales side, 4100 for the purchase side, as passed by the wrappers
                // below.
                r.Erfassungsart = erfassungsart;
            }
            // The rows are not stored here; Insert writes them.
            return rows;
        }

        public static IEnumerable<HistoriePositionen> GetHistorieVK(IDbConnection conn, IDbTransaction trans, short mandant, int connId, string kto, string artikelnummer, int auspraegungId, int anzahlMonate, HistorieModus modus)
            => GetHistorie(conn, trans, mandant, connId, "VK", 4000, kto, artikelnummer, auspraegungId, anzahlMonate);

        public static IEnumerable<HistoriePositionen> GetHistorieEK(IDbConnection conn, IDbTransaction trans, short mandant, int connId, string kto, string artikelnummer, int auspraegungId, int anzahlMonate, HistorieModus modus)
            => GetHistorie(conn, trans, mandant, connId, "EK", 4100, kto, artikelnummer, auspraegungId, anzahlMonate);

        /// <summary>
        /// Removes all rows of the session.
        /// </summary>
        public static void Delete(IDbConnection conn, IDbTransaction trans, short mandant, int connId)
            => conn.Execute("DELETE FROM " + Table + " WHERE Mandant = @mandant AND ConnID = @connId", new { mandant, connId }, trans);

        public static void Insert(IDbConnection conn, IDbTransaction trans, short mandant, List<HistoriePositionen> positionen)
        {
            // Gives e.g. "ID, Mandant, …" with "@ID, @Mandant, …", bound by Dapper from the row's
            // properties of the same names.
            var sql = "INSERT INTO " + Table + " (" + string.Join(", ", Columns) + ") VALUES (" + string.Join(", ", Columns.Select(c => "@" + c)) + ")";
            foreach (var p in positionen)
            {
                // The company argument overrides the row's value; ConnID and ID must already be
                // set on the row.
                p.Mandant = mandant;
                conn.Execute(sql, p, trans);
            }
        }

        /// <summary>
        /// Ordering by ID returns the rows in the order GetHistorie numbered them.
        /// </summary>
        public static IEnumerable<HistoriePositionen> Get(IDbConnection conn, IDbTransaction trans, short mandant, int connId)
            => conn.Query<HistoriePositionen>("SELECT * FROM " + Table + " WHERE Mandant = @mandant AND ConnID = @connId ORDER BY ID", new { mandant, connId }, trans);

        /// <summary>The session's rows filtered by article number and matchcode (parts of them) and a first document date, sorted by a column of the rows.</summary>
        public static IEnumerable<HistoriePositionen> Get(IDbConnection conn, IDbTransaction trans, short mandant, int connId, string artikelnummer, string artikelMatchcode, DateTime? belegdatum, string sortierung)
        {
            // The sort column is used only when it equals a property name ignoring case, e.g.
            // "belegdatum" becomes Belegdatum; anything else sorts by ID.
            var order = Columns.FirstOrDefault(c => string.Equals(c, sortierung, StringComparison.OrdinalIgnoreCase)) ?? "ID";
            // An empty filter becomes "%%" and matches any text; a null matchcode counts as empty
            // through ISNULL, and a null date disables the date filter.
            return conn.Query<HistoriePositionen>("SELECT * FROM " + Table + " WHERE Mandant = @mandant AND ConnID = @connId" +
                                                  " AND Artikelnummer LIKE @artikelnummer AND ISNULL(ArtikelMatchcode, '') LIKE @artikelMatchcode" +
                                                  " AND (@belegdatum IS NULL OR Belegdatum >= @belegdatum) ORDER BY " + order,
                new { mandant, connId, artikelnummer = "%" + artikelnummer + "%", artikelMatchcode = "%" + artikelMatchcode + "%", belegdatum }, trans);
        }

        /// <summary>
        /// Writes both entered quantities per row, using the row's ConnID and ID with the company
        /// argument.
        /// </summary>
        public static void Update(IDbConnection conn, IDbTransaction trans, short mandant, List<HistoriePositionen> positionen)
        {
            foreach (var p in positionen)
                conn.Execute("UPDATE " + Table + " SET MengeEingabe = @MengeEingabe, MengeVPEingabe = @MengeVPEingabe WHERE Mandant = @Mandant AND ConnID = @ConnID AND ID = @ID",
                    new { p.MengeEingabe, p.MengeVPEingabe, Mandant = mandant, p.ConnID, p.ID }, trans);
        }

        /// <summary>
        /// Only the entered quantity of one row changes; the VP variant below changes only
        /// MengeVPEingabe.
        /// </summary>
        public static void SavePositionMenge(IDbConnection conn, IDbTransaction trans, short mandant, int connId, int id, decimal menge)
            => conn.Execute("UPDATE " + Table + " SET MengeEingabe = @menge WHERE Mandant = @mandant AND ConnID = @connId AND ID = @id", new { menge, mandant, connId, id }, trans);

        public static void SavePositionMengeVP(IDbConnection conn, IDbTransaction trans, short mandant, int connId, int id, decimal menge)
            => conn.Execute("UPDATE " + Table + " SET MengeVPEingabe = @menge WHERE Mandant = @mandant AND ConnID = @connId AND ID = @id", new { menge, mandant, connId, id }, trans);
    }
}
