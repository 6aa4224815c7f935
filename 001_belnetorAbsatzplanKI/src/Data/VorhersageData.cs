/*
 * Stores and loads forecast imports: a header row in abaArtikelPlanVorhersagenImport and its
 * positions in abaArtikelPlanVorhersagen, linked by Mandant and ImportId. Insert writes the header
 * with a prepared statement, then bulk-copies the positions through BulkInsert, which first
 * converts them into a DataTable with CreateDataTable by reflection. GetWoche and GetMonat each
 * load the newest import of one type ('w' or 'm') and attach its positions. GetWoche returns the
 * positions as stored, GetMonat sums them per month.
 */
using belnetor.AbsatzplanKI.Entities;
using belnetor.AbsatzplanKI.Extensions;
using belnetor.Shared.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.AbsatzplanKI.Data
{
    public class VorhersageData
    {
        public const string TableImport = "abaArtikelPlanVorhersagenImport";
        public const string TableImportItems = "abaArtikelPlanVorhersagen";
        public const string TableFieldsImport = "Mandant, ImportId, ImportDatum, ImportBenutzer";
        public const string TableFieldsImportItems = "Mandant, ImportId, ID, Artikelnummer, AuspraegungsID, Date, Vorhersage, EnsembleMean, ARIMA, SARIMAX, HWES, XGB, DeepLearning, BestesModell, GAM";

        /// <summary>
        /// Both insert statements are built once, when the class is first used, from blank item
        /// instances.
        /// </summary>
        private static readonly string InsertStatementImport = SqlBuilder.GetSqlInsertString(new VorhersageImportItem(), tableName: TableImport);
        private static readonly string InsertStatementItems = SqlBuilder.GetSqlInsertString(new VorhersageImportSubItem(), tableName: TableImportItems) + ";";

        /// <summary>
        /// Writes the header first, then the details, both under the caller's transaction. Nothing
        /// is committed here, so the caller must commit or roll back.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, VorhersageImportItem vorhersageImport)
        {
            try
            {
                // Insert im Header-Table 
                conn.Execute(InsertStatementImport, vorhersageImport, trans);

                // Insert der Details
                BulkInsert(conn, trans, vorhersageImport.ImportSubItems);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
            }
        }

        public static void BulkInsert(IDbConnection conn, IDbTransaction trans, IEnumerable<VorhersageImportSubItem> items)
        {
            // Bulk copy needs the concrete SqlConnection, and any other IDbConnection raises
            // NotSupportedException. The transaction is cast the same way, which gives null when
            // trans is null or not a SqlTransaction.
            SqlConnection sqlconn = conn as SqlConnection;

            if (sqlconn == null)
                throw new NotSupportedException("Only SqlConnection Supported");

            DataTable dt = CreateDataTable(items);

            sqlconn.BulkInsert(TableImportItems, items, dt, transaction: trans as SqlTransaction);
        }

        /// <summary>
        /// Creates one column per public property of T, named after the property, with
        /// Nullable&lt;X&gt; mapped to X because DataColumn does not accept nullable types. Each
        /// item becomes a row with its property values in the order GetProperties returns them. An
        /// empty list yields a table with columns and no rows.
        /// </summary>
        public static DataTable CreateDataTable<T>(IEnumerable<T> list)
        {
            Type type = typeof(T);
            var properties = type.GetProperties();

            DataTable dataTable = new DataTable();
            dataTable.TableName = typeof(T).FullName;
            foreach (var info in properties)
            {
                dataTable.Columns.Add(new DataColumn(info.Name, Nullable.GetUnderlyingType(info.PropertyType) ?? info.PropertyType));
            }

            foreach (var entity in list)
            {
                object[] values = new object[properties.Length];
                for (int i = 0; i < properties.Length; i++)
                {
                    values[i] = properties[i].GetValue(entity);
                }

                dataTable.Rows.Add(values);
            }

            return dataTable;
        }

        /// <summary>
        /// Returns null when the client has no import of type 'w'. Otherwise it returns the import
        /// with the highest ImportId and all its positions in ascending Date order; ToList runs the
        /// position query before returning.
        /// </summary>
        public static VorhersageImportItem GetWoche(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Letzten Import holen
            string commandText = @"SELECT TOP 1 Mandant, ImportId, ImportDatum, ImportBenutzer FROM abaArtikelPlanVorhersagenImport WITH(READUNCOMMITTED) WHERE Mandant = @Mandant and ImportTyp = @ImportTyp ORDER BY ImportId DESC";
            TraceLog.LogVerbose(commandText);
            VorhersageImportItem importItem = conn.QueryWithUserFields<VorhersageImportItem>(commandText,
                new
                {
                    Mandant = manId,
                    ImportTyp = "w"
                }, trans).FirstOrDefault();
            if (importItem == null)
                return null;

            // Import-Positionen holen
            commandText = @"SELECT Mandant, ImportId, ID, Artikelnummer, AuspraegungsID, Date, Vorhersage, EnsembleMean, ARIMA, SARIMAX, HWES, XGB, DeepLearning, BestesModell, GAM FROM abaArtikelPlanVorhersagen WITH(READUNCOMMITTED) WHERE Mandant = @Mandant AND ImportId = @ImportId  ORDER BY ImportId DESC, Date ASC";
            TraceLog.LogVerbose(commandText);
            // If no import of this type exists, null has already been returned above.
            IEnumerable<VorhersageImportSubItem> importSubItems = conn.QueryWithUserFields<VorhersageImportSubItem>(commandText,
                new
                {
                    Mandant = manId,
                    ImportId = importItem.ImportId
                }, trans);

            // Positionen den Kopf-Daten zuordnen
            importItem.ImportSubItems = importSubItems.ToList();

            return importItem;
        }

        /// <summary>
        /// Same as GetWoche for type 'm', but returns one position per article, variant and
        /// abaDisDatum.Monat with the forecast and model columns summed.
        /// </summary>
        public static VorhersageImportItem GetMonat(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Letzten Import holen
            string commandText = @"SELECT TOP 1 Mandant, ImportId, ImportDatum, ImportBenutzer FROM abaArtikelPlanVorhersagenImport WITH(READUNCOMMITTED) WHERE Mandant = @Mandant and ImportTyp = @ImportTyp ORDER BY ImportId DESC";
            TraceLog.LogVerbose(commandText);
            VorhersageImportItem importItem = conn.QueryWithUserFields<VorhersageImportItem>(commandText,
                new
                {
                    Mandant = manId,
                    ImportTyp = "m"
                }, trans).FirstOrDefault();
            if (importItem == null)
                return null;
            // Import-Positionen holen
            commandText = @"SELECT abaArtikelPlanVorhersagen.Mandant, abaArtikelPlanVorhersagen.ImportId, abaArtikelPlanVorhersagen.Artikelnummer, abaArtikelPlanVorhersagen.AuspraegungsID
   , CAST(CAST(DATEPART(YEAR, MIN(abaArtikelPlanVorhersagen.Date)) AS varchar(4)) + '-' + FORMAT(DATEPART(MONTH, MIN(abaArtikelPlanVorhersagen.Date)),'00') + '-01' AS date) AS Date
   , SUM(Vorhersage) AS Vorhersage, SUM(EnsembleMean) AS EnsembleMean, SUM(ARIMA) AS ARIMA, SUM(SARIMAX) AS SARIMAX, SUM(HWES) AS HWES, SUM(XGB) AS XGB, SUM(DeepLearning) AS DeepLearning 
   FROM abaArtikelPlanVorhersagen WITH(READUNCOMMITTED) 
   INNER JOIN abaDisDatum ON abaDisDatum.Datum = abaArtikelPlanVorhersagen.Date
WHERE Mandant = @Mandant AND ImportId = @ImportID 
GROUP BY abaArtikelPlanVorhersagen.Mandant, abaArtikelPlanVorhersagen.ImportId, abaArtikelPlanVorhersagen.Artikelnummer, abaArtikelPlanVorhersagen.AuspraegungsID, abaDisDatum.Monat
ORDER BY ImportId DESC, abaDisDatum.Monat ASC";
            TraceLog.LogVerbose(commandText);
            IEnumerable<VorhersageImportSubItem> importSubItems = conn.QueryWithUserFields<VorhersageImportSubItem>(commandText,
                new
                {
                    Mandant = manId,
                    ImportId = importItem.ImportId
                }, trans);

            // Positionen den Kopf-Daten zuordnen
            importItem.ImportSubItems = importSubItems.ToList();

            return importItem;
        }
    }
}
