/*
 * Produces where-clause text for account-specific characteristic rows and returns it as the
 * DynamicSql of a command that carries all six parameters. Each condition is added only for a
 * non-empty value. ohnePlatzhalter chooses between exact equality and also accepting '*' rows or
 * variant 0.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System.Text;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data.FromVbNet;

internal static class AnalysenMerkmalKtoSql
{
    internal static string KtoMerkmaleClause(Mandant man, string ktoGruppe, string kto, string artikelGruppe, string artikel, int auspraegungId, bool ohnePlatzhalter, string tableName = "")
    {
        string strWhereClause;
        var strMerVorgabeWhere = new StringBuilder();

        // Each column is prefixed with the marker $&$. CustomReplace later handles that marker
        // together with the table prefix, or with an empty string when tableName is empty. The
        // Mandant condition always comes first.
        strMerVorgabeWhere.Append("$&$Mandant = @Mandant");

        if (!string.IsNullOrEmpty(artikelGruppe))
        {
            if (ohnePlatzhalter)
                strMerVorgabeWhere.Append(" AND $&$Artikelgruppe = @Artikelgruppe");
            else
                strMerVorgabeWhere.Append(" AND (($&$Artikelgruppe = @Artikelgruppe) OR ($&$Artikelgruppe = '*'))");
        }

        // The variant condition depends on the article. With an empty artikel, no variant filter
        // applies, whatever auspraegungId is.
        if (!string.IsNullOrEmpty(artikel))
        {
            if (ohnePlatzhalter)
            {
                strMerVorgabeWhere.Append(" AND $&$Artikelnummer = @Artikelnummer");
                strMerVorgabeWhere.Append(" AND $&$AuspraegungID = @AuspraegungID");
            }
            else
            {
                // Example: artikel "A1" with auspraegungId 5 and wildcards allowed matches rows
                // with Artikelnummer 'A1' or '*' and AuspraegungID 5 or 0.
                strMerVorgabeWhere.Append(" AND (($&$Artikelnummer = @Artikelnummer) OR ($&$Artikelnummer = '*'))");
                strMerVorgabeWhere.Append(" AND (($&$AuspraegungID = @AuspraegungID) OR ($&$AuspraegungID = 0))");
            }
        }

        if (!string.IsNullOrEmpty(ktoGruppe))
        {
            if (ohnePlatzhalter)
                strMerVorgabeWhere.Append(" AND $&$KtoGruppe = @KtoGruppe");
            else
                strMerVorgabeWhere.Append(" AND (($&$KtoGruppe = @KtoGruppe) OR ($&$KtoGruppe = '*'))");
        }

        if (!string.IsNullOrEmpty(kto))
        {
            if (ohnePlatzhalter)
                strMerVorgabeWhere.Append(" AND $&$Kto = @Kto");
            else
                strMerVorgabeWhere.Append(" AND (($&$Kto = @Kto) OR ($&$Kto = '*'))");
        }

        if (string.IsNullOrEmpty(tableName))
        {
            strWhereClause = strMerVorgabeWhere.ToString().CustomReplace("", "$&$");
        }
        else
        {
            strWhereClause = strMerVorgabeWhere.ToString().CustomReplace(tableName + ".", "$&$");
        }

        // All six parameters are appended, even when their condition was skipped.
        IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(strWhereClause);
        cmd.AppendInParameter("Mandant", typeof(short), man.Id);
        cmd.AppendInParameter("Artikelnummer", typeof(string), artikel);
        cmd.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
        cmd.AppendInParameter("Artikelgruppe", typeof(string), artikelGruppe);
        cmd.AppendInParameter("Kto", typeof(string), kto);
        cmd.AppendInParameter("KtoGruppe", typeof(string), ktoGruppe);

        // Only the SQL text leaves this method; the command object itself is not returned.
        return cmd.DynamicSql;
    }
}
