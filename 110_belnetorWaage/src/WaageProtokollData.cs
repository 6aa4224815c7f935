/*
 * Lists and marks the weighing slips awaiting print through plain ADO.NET commands on a connection
 * and transaction that the caller owns. The listing selects rows with Gedruckt = 0, and
 * UpdateGedruckt sets that row's Gedruckt to -1, so a marked row drops out of later listings.
 */
using System.Collections.Generic;
using System.Data;

namespace belnetor.Waage.Core;

/// <summary>
/// The weighing slips still to print: logged weighings with DruckEtikett set and Gedruckt not yet
/// set, on the scales of one Mandant.
/// </summary>
public static class WaageProtokollData
{
    public static List<WiegescheinKey> GetWiegescheinenichtGedruckt(IDbConnection conn, IDbTransaction trans, short manId)
    {
        var result = new List<WiegescheinKey>();
        // -1 marks a set flag and 0 an unset one. Rows come back in ascending ProtokollId,
        // filtered to the scales of the given Mandant.
        IDbCommand cmd = Command(conn, trans,
            "SELECT ProtokollId, WaageId FROM abaWaageProtokoll WHERE DruckEtikett = -1 AND Gedruckt = 0 " +
            "AND WaageId IN (SELECT WaageId FROM abaWaage WHERE Mandant = @man) ORDER BY ProtokollId", "@man", manId);
        using (IDataReader reader = cmd.ExecuteReader())
        {
            while (reader.Read())
                result.Add(new WiegescheinKey
                {
                    ProtokollId = System.Convert.ToInt32(reader["ProtokollId"]),
                    WaageId = System.Convert.ToInt32(reader["WaageId"])
                });
        }
        return result;
    }

    /// <summary>
    /// An id that matches no row changes nothing and raises no error.
    /// </summary>
    public static void UpdateGedruckt(IDbConnection conn, IDbTransaction trans, int protokollId)
    {
        Command(conn, trans, "UPDATE abaWaageProtokoll SET Gedruckt = -1 WHERE ProtokollId = @id", "@id", protokollId).ExecuteNonQuery();
    }

    /// <summary>
    /// Attaching the transaction matters, because providers such as SqlClient reject commands on a
    /// connection that has an open transaction the command is not enlisted in.
    /// </summary>
    private static IDbCommand Command(IDbConnection conn, IDbTransaction trans, string sql, string name, object value)
    {
        IDbCommand cmd = conn.CreateCommand();
        cmd.Transaction = trans;
        cmd.CommandText = sql;
        IDbDataParameter prm = cmd.CreateParameter();
        prm.ParameterName = name;
        prm.Value = value;
        cmd.Parameters.Add(prm);
        return cmd;
    }
}
