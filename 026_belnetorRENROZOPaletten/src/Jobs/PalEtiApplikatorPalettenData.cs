/*
 * Reads the applicator's pallet rows that still need importing, attaches to each its batch and
 * serial number rows (matched by Versandeinheit) and user field values taken from the row's
 * columns, and writes the import outcome back by ID. GetUnprocessed and UpdateImport share one
 * flag convention: -1 for true, 0 for false, and null read as 0.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten.Jobs
{
    /// <summary>
    /// The applicator's tables: rows neither imported nor failed, and changed rows whose change
    /// is not imported (and not failed), with batches, serial numbers and user fields.
    /// </summary>
    public static class PalEtiApplikatorPalettenData
    {
        public static List<PalEtiApplikatorPalettenItem> GetUnprocessed(IDbConnection conn, IDbTransaction trans)
        {
            // A row is picked when it is neither imported nor failed, or when it is changed (-1)
            // and the change is neither imported nor failed; e.g. IstImportiert -1, IstGeaendert
            // -1, IstAenderungImportiert 0, IstFehler null is picked by the second clause.
            const string where = " where (isnull(IstImportiert, 0) = 0 and isnull(IstFehler, 0) = 0)"
                + " or (isnull(IstGeaendert, 0) = -1 and isnull(IstAenderungImportiert, 0) = 0 and isnull(IstFehler, 0) = 0) order by ID";
            var items = conn.Query<PalEtiApplikatorPalettenItem>("select * from abaPalEtiApplikatorPaletten" + where, null, trans).ToList();
            // The same rows are read again as column dictionaries, so user field columns the typed
            // item has no property for can be read; rows[i] belongs to items[i] because both
            // queries use the same where clause and order by ID.
            var rows = conn.Query("select * from abaPalEtiApplikatorPaletten" + where, null, trans).Cast<IDictionary<string, object>>().ToList();
            for (int i = 0; i < items.Count; i++)
            {
                var item = items[i];
                item.UserDefinedFields = ReadUserFields(conn, trans, item.UserDefinedFieldsClassName, rows[i]);
                // The pallet row's Versandeinheit is the only link to its batches; a missing or
                // null Verfallsdatum or Menge stays null, and a null Menge is filled later by
                // ToMengePositionItem.
                foreach (IDictionary<string, object> row in conn.Query("select * from abaPalEtiApplikatorPalChargen where Versandeinheit = @Versandeinheit", new { item.Versandeinheit }, trans))
                    item.Chargen.Add(new PalEtiApplicatorPalChargeItem
                    {
                        Versandeinheit = item.Versandeinheit,
                        Charge = row["Charge"] as string,
                        Verfallsdatum = row.TryGetValue("Verfallsdatum", out var v) && v != null ? System.Convert.ToDateTime(v) : (System.DateTime?)null,
                        Menge = row.TryGetValue("Menge", out var m) && m != null ? System.Convert.ToDecimal(m) : (decimal?)null,
                        UserDefinedFields = ReadUserFields(conn, trans, "ApplikatorPalChargen", row)
                    });
                foreach (IDictionary<string, object> row in conn.Query("select * from abaPalEtiApplikatorPalSerienNr where Versandeinheit = @Versandeinheit", new { item.Versandeinheit }, trans))
                    item.SerienNrn.Add(new PalEtiApplicatorPalSerienNrItem
                    {
                        Versandeinheit = item.Versandeinheit,
                        SerienNr = row["SerienNr"] as string,
                        UserDefinedFields = ReadUserFields(conn, trans, "ApplikatorPalSerienNr", row)
                    });
            }
            return items;
        }

        /// <summary>Writes back the import flags and messages of the row.</summary>
        public static void UpdateImport(IDbConnection conn, IDbTransaction trans, PalEtiApplikatorPalettenItem item)
        {
            // Versandeinheit and Belegjahr are written back too, so values the import set on the
            // item are stored; booleans go in as -1 or 0, the convention GetUnprocessed reads.
            const string sql = "update abaPalEtiApplikatorPaletten set IstImportiert = @IstImportiert, IstAenderungImportiert = @IstAenderungImportiert, "
                + "IstFehler = @IstFehler, Meldungen = @Meldungen, Versandeinheit = @Versandeinheit, Belegjahr = @Belegjahr where ID = @ID";
            conn.Execute(sql, new
            {
                IstImportiert = (short)(item.IstImportiert ? -1 : 0),
                IstAenderungImportiert = (short)(item.IstAenderungImportiert ? -1 : 0),
                IstFehler = (short)(item.IstFehler ? -1 : 0),
                item.Meldungen,
                item.Versandeinheit,
                item.Belegjahr,
                item.ID
            }, trans);
        }

        /// <summary>The user fields of the class (USysClassFields), each with the value of its column in the row.</summary>
        private static UserDefinedFieldsCollection ReadUserFields(IDbConnection conn, IDbTransaction trans, string className, IDictionary<string, object> row)
        {
            var fields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, className);
            // A field whose column is not in the row keeps the value the provider gave it.
            foreach (var f in fields)
                if (row.TryGetValue(f.Field, out var value)) f.Value = value;
            return fields;
        }
    }
}
