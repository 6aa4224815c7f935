/*
 * Looks up the selectable group values for a user field that is active for an MDE document type,
 * following the field's combo box source to ELBELORGruppen.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;

namespace belnetor.Mde.Next.Data
{
    public static class GruppenData
    {
        public static IEnumerable<GruppenItem> GetGruppenValues(IDbConnection conn, IDbTransaction trans, short manId, string className, string fieldName, string mdeBelegart)
        {
            // Groups of Mandant 0 are included for every Mandant, and because of the left joins a
            // configured field without groups can still return a row with null values.
            string stmt = "select g.Gruppe, g.Bezeichnung from abaMdeBelegartenUserFields a "
            + " inner join USysClassFields c on a.Class = c.Class and a.Field = c.Field left join USysUserdefinedGroups u "
            + "  on c.ComboBoxSource = u.Property and c.ComboBoxMode = 2 left join ELBELORGruppen g   "
            + " on u.ID = g.Typ  and(g.mandant = a.Mandant or g.Mandant = 0) where a.Mandant = @manId and a.Aktiv = -1 and c.Field = @fieldName and c.Class = @className and a.Kennzeichen = @mdeBelegart";
            var items = conn.Query<GruppenItem>(stmt, new {manId, className, fieldName, mdeBelegart }, trans);
            return items;
        }
    }
}
