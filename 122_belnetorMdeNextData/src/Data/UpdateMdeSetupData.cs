/*
 * Reads the APK setup row that is valid today from abaMdeGeraeteSetup: GetMdeVersionNummer returns
 * its version as text and GetMdeAPK returns its file bytes. Both queries share the same filter and
 * ordering and take only the first row.
 */
using System;
using System.Data;
using Dapper;
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data.Data
{
    public static class UpdateMdeSetupData
    {
        public static string GetMdeVersionNummer(IDbConnection conn, IDbTransaction trans)
        {
            // In SQL Server, NULL sorts lowest, so under GueltigBis DESC an open-ended row comes
            // after dated rows. A row valid until a set end date therefore wins over an open-ended
            // one, and the version columns break ties. CONCAT turns NULL parts into empty text.
            var query = " SELECT TOP(1) CONCAT(Major, '.', Minor, '.', Build, '.', Revision) AS Version " +
                      "FROM abaMdeGeraeteSetup with (readuncommitted) WHERE " +
                      " (GueltigVon <= CONVERT(DATE, GETDATE()) AND (GueltigBis >= CONVERT(DATE, GETDATE()) OR GueltigBis IS NULL)) AND (FileType='APK') " +
                      " ORDER BY GueltigBis DESC, Major DESC, Minor DESC, Build DESC, Revision DESC";

            // The SQL Server table hint is not valid SQLite syntax, so it is removed for that
            // engine. The rest of the text is left as it is.
            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                query = query.Replace("with (readuncommitted)", "");

            // Returns null when no row matches.
            return conn.ExecuteScalar<string>(query, transaction: trans);
        }

        public static byte[] GetMdeAPK(IDbConnection conn, IDbTransaction trans)
        {
            // Uses the same validity filter and ordering as the version query, so the package
            // comes from the same row as the reported version.
            var query = "SELECT TOP(1) [File] FROM abaMdeGeraeteSetup with (readuncommitted) WHERE  (GueltigVon <= CONVERT(DATE, GETDATE()) AND (GueltigBis >= CONVERT(DATE, GETDATE()) OR GueltigBis IS NULL)) " +
                      " AND (FileType='APK') ORDER BY GueltigBis DESC, Major DESC, Minor DESC, Build DESC, Revision DESC";

            if (conn.DBEngine() == DatabaseEngine.Sqlite)
                query = query.Replace("with (readuncommitted)", "");

            // Returns null when no APK row is valid today.
            return conn.ExecuteScalar<byte[]>(query, transaction: trans);
        }
    }
}
