/*
 * Looks up the lead-day row for a client, postal code and shipping type in
 * abaVerfuegbarkeitVorlauftage, where stored values may contain '*' wildcards. The query matches
 * each stored pattern against the given values, sorts the matches descending, and returns only the
 * first row.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.OfficeLine.Wawi.BelegBasic.Parameters;
using System.Data;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Vorlauftage
{
    /// <summary>
    /// API für den Zugriff auf Daten in der Tabelle abaVerfuegbarkeitVorlauftage
    /// </summary>
    public static class VorlauftagData
    {
        public static Vorlauftag Get(IDbConnection conn, IDbTransaction trans, short manId, string plz, string versand)
        {
            // The '*' in a stored Plz or Versand becomes SQL's '%', so a stored "8*" matches the
            // postal code "80331"; among several matches, descending Plz and then Versand order
            // decides which one comes first.
            string sql = @"select * from abaVerfuegbarkeitVorlauftage
                            where Mandant = @Mandant
                            and @Plz Like REPLACE(plz, '*', '%')
                            and @Versand like REPLACE(Versand, '*', '%')
                            order by Plz desc, Versand desc";
            return conn.QueryWithUserFieldsFirstOrDefault<Vorlauftag>(sql, param: new {Mandant = manId, Plz = plz, Versand = versand }, trans);
        }
    }
}
