/*
 * Builds the SQL select commands that load the active analysis characteristics of an article,
 * either per article and variant or per account. The article query first builds a parameterised
 * where clause on a temporary command. It then embeds that command's DynamicSql text in a select
 * joined to the characteristic master table, and to the repetition table when a type is given. The
 * account query looks up account and article groups when wildcards are wanted and takes its where
 * clause from AnalysenMerkmalKtoSql.KtoMerkmaleClause. Neither method runs a query; callers get
 * the command back.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System.Text;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data.FromVbNet;

public static class AnalysenMerkmalFunctionsSql
{
    /// <summary>
    /// Returns abaArtikelAnalysenMerkmale rows with the master row's name, group, type and nullable
    /// flag, ordered by MerkmalID. For a bill-of-materials element, referenz is used as the article
    /// number with variant 0, and artikel and auspraegungId are ignored.
    /// </summary>
    public static IGenericCommand ArtikelAnalysenMerkmaleSelectCommand(Mandant man, string artikel, int auspraegungId, string wiederholungsTyp, bool istStuecklistenelement, string referenz = "EMPTY")
    {
        var strWhereClause = new StringBuilder();
        var strCommand = new StringBuilder();
        
        // Both the article row and the joined master row must have Aktiv equal to -1.
        strWhereClause.Append("abaArtikelAnalysenMerkmale.Mandant = @Mandant");
        strWhereClause.Append(" and abaArtikelAnalysenMerkmale.Aktiv = -1");

        if (istStuecklistenelement)
        {
            // referenz defaults to "EMPTY", so a caller that omits it matches only an article
            // stored with that literal number.
            strWhereClause.Append(" AND abaArtikelAnalysenMerkmale.Artikelnummer = @Referenz");
            strWhereClause.Append(" AND abaArtikelAnalysenMerkmale.AuspraegungID = 0");
        }
        else
        {
            strWhereClause.Append(" AND abaArtikelAnalysenMerkmale.Artikelnummer = @Artikelnummer");
            strWhereClause.Append(" AND abaArtikelAnalysenMerkmale.AuspraegungID = @AuspraegungID");
        }

        // nur das Merkmal auswählen, falls ein WiederholungsTyp-Wert vorhanden ist
        if (wiederholungsTyp is not null)
            strWhereClause.Append(" AND abaArtikelAnalysenMerkmaleWdh.WiederholungsTyp = @WiederholungsTyp");
        else
        {
            // bei Wiederholungstyp = null, die Merkmale in der abaArtikelAnalysenMerkmaleWdh-Tabelle auslassen, falls vorhanden
            strWhereClause.Append(" AND NOT EXISTS (SELECT 1 FROM abaArtikelAnalysenMerkmaleWdh WITH (ReadUncommitted)");
            // The subquery is correlated on all four key columns, so a characteristic is dropped
            // only when its own article, variant and MerkmalID have a repetition row.
            strWhereClause.Append(             "                 WHERE abaArtikelAnalysenMerkmaleWdh.Mandant = abaArtikelAnalysenMerkmale.Mandant");
            strWhereClause.Append(            "                  AND abaArtikelAnalysenMerkmaleWdh.Artikelnummer = abaArtikelAnalysenMerkmale.Artikelnummer");
            strWhereClause.Append(            "                  AND abaArtikelAnalysenMerkmaleWdh.AuspraegungID = abaArtikelAnalysenMerkmale.AuspraegungID");
            strWhereClause.Append(            "                  AND abaArtikelAnalysenMerkmaleWdh.MerkmalID = abaArtikelAnalysenMerkmale.MerkmalID)");
        }

        // This refers to abaAnalysenMerkmale, which is joined only in the final select, so the
        // clause is valid only inside that statement.
        strWhereClause.Append(" AND abaAnalysenMerkmale.Aktiv = -1");

        // The clause is put on a separate command so that parameters can be attached. Its
        // DynamicSql text then replaces the builder contents, and the returned command gets no
        // parameters of its own.
        var tmpCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(strWhereClause.ToString(), true);
        // Parameters are added under the same conditions as their placeholders above, and the two
        // must be kept in step.
        tmpCommand.AppendInParameter("Mandant", typeof(short), man.Id);
        if (istStuecklistenelement)
            tmpCommand.AppendInParameter("Referenz", typeof(string), referenz);
        else
        {
            tmpCommand.AppendInParameter("Artikelnummer", typeof(string), artikel);
            tmpCommand.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
        }
        if (wiederholungsTyp is not null)
        {
            tmpCommand.AppendInParameter("WiederholungsTyp", typeof(string), wiederholungsTyp);
        }
        strWhereClause.Clear();
        strWhereClause.Append(tmpCommand.DynamicSql);

        strCommand.Append("SELECT abaArtikelAnalysenMerkmale.*");
        strCommand.Append(", abaAnalysenMerkmale.Bezeichnung");
        strCommand.Append(", abaAnalysenMerkmale.MerkmalGruppe");
        strCommand.Append(", abaAnalysenMerkmale.Aktiv");
        strCommand.Append(", abaAnalysenMerkmale.[Type] AS MerkmalTyp");
        strCommand.Append(", abaAnalysenMerkmale.Nullable");
        strCommand.Append(" FROM abaArtikelAnalysenMerkmale WITH (ReadUncommitted)");
        strCommand.Append(" INNER JOIN abaAnalysenMerkmale WITH (ReadUncommitted)");
        strCommand.Append("  ON abaArtikelAnalysenMerkmale.Mandant = abaAnalysenMerkmale.Mandant");
        strCommand.Append("  AND abaArtikelAnalysenMerkmale.MerkmalID = abaAnalysenMerkmale.MerkmalID");

        // This join must stay paired with the WiederholungsTyp condition in the where clause. A
        // characteristic with several repetition rows of the same type appears once per such row.
        if (wiederholungsTyp is not null)
        {
            strCommand.Append(" INNER JOIN abaArtikelAnalysenMerkmaleWdh WITH (ReadUncommitted)");
            strCommand.Append("  ON abaArtikelAnalysenMerkmaleWdh.Mandant = abaArtikelAnalysenMerkmale.Mandant");
            strCommand.Append("  AND abaArtikelAnalysenMerkmaleWdh.Artikelnummer = abaArtikelAnalysenMerkmale.Artikelnummer");
            strCommand.Append("  AND abaArtikelAnalysenMerkmaleWdh.AuspraegungID = abaArtikelAnalysenMerkmale.AuspraegungID");
            strCommand.Append("  AND abaArtikelAnalysenMerkmaleWdh.MerkmalID = abaArtikelAnalysenMerkmale.MerkmalID");
        }

        strCommand.AppendFormat(" WHERE {0}", strWhereClause);
        strCommand.Append(" ORDER BY abaArtikelAnalysenMerkmale.MerkmalID");

        return man.MainDevice.GenericConnection.CreateSqlStringCommand(strCommand.ToString(), true);
    }

    /// <summary>
    /// Selects abaArtikelAnalysenMerkmaleKto rows joined to the master table, ordered by MerkmalID.
    /// With mitPlatzhalter the clause also accepts '*' rows and variant 0. Without it, only exact
    /// article, variant and account matches qualify, and no group conditions are applied.
    /// </summary>
    public static IGenericCommand KontoAnalysenMerkmaleSelectCommand(Mandant man, string artikel, int auspraegungId, string kto, bool mitPlatzhalter, bool istStuecklistenelement, string referenz = "EMPTY")
    {
        StringBuilder strWhereClause;
        StringBuilder strFromClause;

        var strCommand = new StringBuilder();

        strWhereClause = new StringBuilder();

        if (mitPlatzhalter)
        {
            string strKtoGruppe = "";
            strFromClause = new StringBuilder();
            // Lookup.GetString takes a plain filter string, so the values are inlined as literals
            // with ToSqlString.
            strFromClause.AppendFormat("Mandant = {0} AND Kto = {1}", man.Id, kto.ToSqlString());
            strKtoGruppe = man.MainDevice.GenericConnection.Lookup.GetString("Gruppe", "ELBELORKontokorrent", strFromClause.ToString(), "");

            string strArtGruppe = "";
            strFromClause = new StringBuilder();
            if (istStuecklistenelement)
                strFromClause.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", man.Id, referenz.ToSqlString());
            else
                strFromClause.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", man.Id, artikel.ToSqlString());
            // If either lookup yields an empty or null group, KtoMerkmaleClause leaves that group
            // condition out, so rows of any group pass.
            strArtGruppe = man.MainDevice.GenericConnection.Lookup.GetString("Artikelgruppe", "ELBELORArtikel", strFromClause.ToString(), "");
            
            // Bill-of-materials elements always pass variant 0 and use referenz in place of the
            // article number.
            if (istStuecklistenelement)
                strWhereClause.Append(AnalysenMerkmalKtoSql.KtoMerkmaleClause(man, strKtoGruppe, kto, strArtGruppe, referenz, 0, false, "abaArtikelAnalysenMerkmaleKto"));
            else
                strWhereClause.Append(AnalysenMerkmalKtoSql.KtoMerkmaleClause(man, strKtoGruppe, kto, strArtGruppe, artikel, auspraegungId, false, "abaArtikelAnalysenMerkmaleKto"));
        }
        else
        {
            if (istStuecklistenelement)
                strWhereClause.Append(AnalysenMerkmalKtoSql.KtoMerkmaleClause(man, "", kto, "", referenz, 0, true, "abaArtikelAnalysenMerkmaleKto"));
            else
                strWhereClause.Append(AnalysenMerkmalKtoSql.KtoMerkmaleClause(man, "", kto, "", artikel, auspraegungId, true, "abaArtikelAnalysenMerkmaleKto"));
        }

        // The delegated clause always starts with the Mandant condition, so appending with a
        // leading AND stays valid.
        strWhereClause.Append(" AND abaAnalysenMerkmale.Aktiv = -1");

        strCommand.Append("SELECT abaArtikelAnalysenMerkmaleKto.*");
        strCommand.Append(", abaAnalysenMerkmale.Bezeichnung");
        strCommand.Append(", abaAnalysenMerkmale.MerkmalGruppe");
        strCommand.Append(", abaAnalysenMerkmale.Aktiv");
        strCommand.Append(", abaAnalysenMerkmale.[Type] AS MerkmalTyp");
        strCommand.Append(", abaAnalysenMerkmale.Nullable");
        strCommand.Append(" FROM abaArtikelAnalysenMerkmaleKto WITH (ReadUncommitted)");
        strCommand.Append(" INNER JOIN abaAnalysenMerkmale WITH (ReadUncommitted)");
        strCommand.Append("  ON abaArtikelAnalysenMerkmaleKto.Mandant = abaAnalysenMerkmale.Mandant");
        strCommand.Append("  AND abaArtikelAnalysenMerkmaleKto.MerkmalID = abaAnalysenMerkmale.MerkmalID");
        strCommand.AppendFormat(" WHERE {0}", strWhereClause);
        strCommand.Append(" ORDER BY abaArtikelAnalysenMerkmaleKto.MerkmalID");

        return man.MainDevice.GenericConnection.CreateSqlStringCommand(strCommand.ToString(), true);
    }
}
