using Dapper;
using System.Data;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// Datenzugriff auf die Mandanteneinstellungen
    /// </summary>
    public static class MandantenData
    {
        /// <summary>
        /// Liefert eine neue Instanz aller Einstellungen für einen bestimmten Mandanten
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <returns></returns>
        public static IEnumerable<MandantenItem> Get(IDbConnection conn, IDbTransaction trans, short manId)
        {
            // Returns every setting row of the client, ordered by Eigenschaft.
            var sql = @"Select * from ELBELORMandanten where Mandant = @manId order by Eigenschaft";

            return conn.Query<MandantenItem>(sql, new { manId }, trans, buffered: true);
        }

        /// <summary>
        /// Liefert eine neue Instanz für eine bestimmte Eiegnschaft zurück
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="eigenschaft"></param>
        /// <returns></returns>
        public static MandantenItem Get(IDbConnection conn, IDbTransaction trans, short manId, int eigenschaft)
        {
            var sql = @"Select * from ELBELORMandanten where Mandant = @manId and Eigenschaft = @eigenschaft";

            // Returns null when the client has no row for this property.
            return conn.QueryFirstOrDefault<MandantenItem>(sql, new { manId, eigenschaft }, trans);
        }
    }
}
