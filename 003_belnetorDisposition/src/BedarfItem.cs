/*
 * Defines the fields of one demand record and writes a batch of such records into the abaDisBedarf
 * table inside the caller's transaction, using a bulk-insert extension on SqlConnection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using belnetor.Shared;

namespace belnetor.Disposition
{
    class BedarfItem
    {
        public Int16 Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public Int32? AuspraegungID { get; set; }
        public string Standort { get; set; }
        public DateTime? Termin { get; set; }
        public decimal? MengeBasis { get; set; }
        public decimal? MengeBasisNichtVerfuegbar { get; set; }
    }

    class BedarfData
    {
        public static void BulkInsert(IDbConnection conn, IDbTransaction trans, IEnumerable<BedarfItem> items)
        {
            // The connection is rejected before any rows are sent unless it is a SqlConnection. A
            // transaction that is not a SqlTransaction reaches the bulk insert as null through the
            // as cast.
            var sqlConnection = conn as SqlConnection;
            if (sqlConnection == null)
                throw new NotSupportedException("Only SqlConnection Supported");

            sqlConnection.BulkInsert("abaDisBedarf", items, null, 0, trans as SqlTransaction);
        }
    }
}
