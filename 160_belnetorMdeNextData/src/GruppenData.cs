/*
 * Returns the selectable groups of one user field. The field's active configuration for the
 * Mandant is joined to its class field, and only for ComboBoxMode 2 are the matching groups of the
 * Mandant or of Mandant 0 attached. The left joins still return a row, with null Gruppe and
 * Bezeichnung, when no group matches.
 */
using Dapper;
using System.Data;

namespace belnetor.MdeNext.Data
{
    public static class GruppenData
    {
        public static IEnumerable<GruppenItem> GetGruppenValues(IDbConnection conn, IDbTransaction trans, short manId, string className, string fieldName)
        {
            var sql = @"select g.Gruppe, g.Bezeichnung from abaMdeBelegartenUserFields a 
                        inner join USysClassFields c on a.Class = c.Class and a.Field = c.Field
                        left join USysUserdefinedGroups u 
                          on c.ComboBoxSource = u.Property and c.ComboBoxMode = 2
                        left join ELBELORGruppen g 
                           on u.ID = g.Typ 
                          and(g.mandant = a.Mandant or g.Mandant = 0)
                        where a.Mandant = @manId and a.Aktiv = -1 and c.Field = @fieldName and c.Class = @className";

            return conn.Query<GruppenItem>(sql, new {manId, className, fieldName}, trans, buffered:true);
        }
    }
}
