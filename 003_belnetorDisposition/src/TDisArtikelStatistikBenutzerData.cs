/*
 * Reads and writes rows of tabaDisArtikelStatistikBenutzer through Dapper, using SQL text built by
 * SqlBuilder into static fields. Rows are read by ID, or by Mandant and Benutzer with an optional
 * Standort. Save picks Insert when ID is 0 and Update otherwise, and Insert writes the new
 * identity back into the item. UpdateSummenGeaendert rewrites the total columns of a user's
 * changed rows with sums read from abaDisArtikelStatistikBenutzer.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Disposition
{
    public static class TDisArtikelStatistikBenutzerData
    {
        private const string Table = "tabaDisArtikelStatistikBenutzer";
        /// <summary>
        /// ID and Timestamp are handed to the insert and update builders as read-only; after an
        /// insert, ID is read back through SCOPE_IDENTITY instead.
        /// </summary>
        private const string ReadonlyProperties = "ID, Timestamp";
        private const string ItemClause = "ID = @ID";
        private const string BenutzerClause = "Mandant = @Mandant and Benutzer = @Benutzer";
        private const string BenutzerStandortClause = "Mandant = @Mandant and Standort = @Standort and Benutzer = @Benutzer";
        /// <summary>
        /// These statements are built once, when the class is first used, and reused on every call.
        /// </summary>
        private static readonly string SelectItemStatement = SqlBuilder.GetSqlSelectString(new TDisArtikelStatistikBenutzer(), Table, ItemClause);
        private static readonly string SelectBenutzerStatement = SqlBuilder.GetSqlSelectString(new TDisArtikelStatistikBenutzer(), Table, BenutzerClause);
        private static readonly string SelectBenutzerStandortStatement = SqlBuilder.GetSqlSelectString(new TDisArtikelStatistikBenutzer(), Table, BenutzerStandortClause);
        /// <summary>
        /// SCOPE_IDENTITY returns the identity created by this INSERT in the same scope, so Insert
        /// gets the new ID in the same round trip.
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new TDisArtikelStatistikBenutzer(), Table, null, ReadonlyProperties) + "; SELECT SCOPE_IDENTITY();";
        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new TDisArtikelStatistikBenutzer(), Table, ItemClause, ReadonlyProperties);
        
        /// <summary>
        /// Returns every row of the user in the Mandant across all sites; an unknown user gives an
        /// empty sequence.
        /// </summary>
        public static IEnumerable<TDisArtikelStatistikBenutzer> Get(IDbConnection conn, IDbTransaction trans, short manId, string benutzer)
        {
            var param = new
            {
                Mandant = manId,
                Benutzer = benutzer
            };
            IEnumerable<TDisArtikelStatistikBenutzer> items =
                conn.Query<TDisArtikelStatistikBenutzer>(SelectBenutzerStatement, param, trans);
            return items;
        }

        /// <summary>
        /// Narrows the first overload to one Standort. Benutzer comes before standort, so swapping
        /// the two strings still compiles but matches other rows.
        /// </summary>
        public static IEnumerable<TDisArtikelStatistikBenutzer> Get(IDbConnection conn, 
            IDbTransaction trans, short manId, string benutzer, string standort)
        {
            var param = new
            {
                Mandant = manId,
                Standort = standort,
                Benutzer = benutzer
            };
            IEnumerable<TDisArtikelStatistikBenutzer> items =
                conn.Query<TDisArtikelStatistikBenutzer>(SelectBenutzerStandortStatement, param, trans);
            return items;
        }

        /// <summary>
        /// Returns null when no row has this ID.
        /// </summary>
        public static TDisArtikelStatistikBenutzer Get(IDbConnection conn, IDbTransaction trans, int id)
        {
            var param = new
            {
                ID = id
            };

            return conn.QueryFirstOrDefault<TDisArtikelStatistikBenutzer>(SelectItemStatement, param, trans);
        }

        /// <summary>
        /// ExecuteScalar&lt;int&gt; converts the numeric SCOPE_IDENTITY value to int and stores it
        /// in item.ID, so a later Save on the same object goes to Update.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, TDisArtikelStatistikBenutzer item)
        {
            item.ID = conn.ExecuteScalar<int>(InsertStatement, item, trans);
        }

        public static void Update(IDbConnection conn, IDbTransaction trans, TDisArtikelStatistikBenutzer item)
        {
            // A commandTimeout of 0 lets the command run without a time limit.
            conn.Execute(UpdateStatement, item, trans, commandTimeout: 0);
        }

        /// <summary>
        /// ID 0 marks a row not yet inserted; any other value updates the row with that ID.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, TDisArtikelStatistikBenutzer item)
        {
            if (item.ID == 0)
                Insert(conn, trans, item);
            else
                Update(conn, trans, item);
        }

        /// <summary>
        /// Recalculates across all sites with the default column set.
        /// </summary>
        public static void UpdateSummenGeaendert(IDbConnection conn, IDbTransaction trans, short manId, string benutzer)
        {
            UpdateSummenGeaendert(conn, trans, manId, benutzer, null, null);
        }

        public static void UpdateSummenGeaendert(IDbConnection conn, IDbTransaction trans, short manId, string benutzer, string bereich)
        {
            UpdateSummenGeaendert(conn, trans, manId, benutzer, bereich, null);
        }

        /// <summary>
        /// Only the user's rows in the Mandant with IstGeaendert = -1 are updated, and each of them
        /// gets the same sums. For example, two matching source rows with GesamtPreis 10 and 5 set
        /// Gesamtpreis to 15 on every target row. When no source row matches, SUM yields NULL and
        /// the totals become NULL.
        /// </summary>
        public static void UpdateSummenGeaendert(IDbConnection conn, IDbTransaction trans, short manId, string benutzer, string bereich, string standort)
        {
            var whereClause = $"{Table}.Mandant = @Mandant AND {Table}.Benutzer = @Benutzer AND {Table}.IstGeaendert = -1";
            // The subqueries match on Mandant, Benutzer and IstGeaendert, so each sum covers the
            // user's changed rows in the same Mandant.
            var whereClause2 = $"abaDisArtikelStatistikBenutzer.Mandant = {Table}.Mandant AND abaDisArtikelStatistikBenutzer.Benutzer = {Table}.Benutzer AND abaDisArtikelStatistikBenutzer.IstGeaendert = -1";
            // A null standort adds no site filter, so both the target rows and the summed rows
            // span every site; the Standort parameter is then sent but not referenced.
            if (standort != null)
            {
                whereClause += " AND Standort = @Standort";
                whereClause2 += " AND Standort = @Standort";
            }
            var statement = $"UPDATE {Table} ";
            // 'EK', null and any other value fill the targets from the plain source columns, while
            // 'RAV' fills the same target columns from the RAV-suffixed source columns.
            switch (bereich)
            {
                case "EK":
                    statement += $" SET Gesamtpreis = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtPreis) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtVolumen = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtVolumen) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtGewicht = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtGewicht) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtWertMEK = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtWertMEK) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtWertKEK = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtWertKEK) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtWertLEK = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtWertLEK) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2})";
                    break;
                case "RAV":
                    statement += $" SET Gesamtpreis = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtPreisRAV) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtVolumen = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtVolumenRAV) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtGewicht = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtGewichtRAV) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtWertMEK = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtWertMEKRAV) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtWertKEK = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtWertKEKRAV) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtWertLEK = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtWertLEKRAV) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2})";
                    break;
                default:
                    statement += $" SET Gesamtpreis = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtPreis) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtVolumen = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtVolumen) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtGewicht = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtGewicht) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtWertMEK = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtWertMEK) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtWertKEK = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtWertKEK) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2}), " +
                                 $"GesamtWertLEK = (SELECT SUM(abaDisArtikelStatistikBenutzer.GesamtWertLEK) FROM abaDisArtikelStatistikBenutzer WHERE {whereClause2})";
                    break;
            }
            // UPDATE with a FROM clause is SQL Server syntax; the subqueries reach the row being
            // updated through the Table-qualified columns in whereClause2.
            statement += $" FROM {Table} WHERE {whereClause}";
            var param = new
            {
                Mandant = manId,
                Benutzer = benutzer,
                Standort = standort,
            };
            conn.Execute(statement, param, trans, commandTimeout: 0);
        }
    }
}
