/*
 * Sets the default label count (USER_Etikett) on ELBELORAnlagen rows of the current Mandant with a
 * single SQL UPDATE built from optional range filters. The number of affected rows is then
 * reported through cancelMessage. Anlage and Anlagegruppe bounds narrow the rows only when they
 * are filled in. WerteUeberschreiben chooses between rows that already hold a value and rows where
 * it is still NULL. A failure aborts with the exception message.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using System;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    #region Klasse MacroProcessGrundlagenAnzahlEtikettenAnlagen
    /// <summary>
    /// Standardanzahl Etiketten für Anlagen
    /// </summary>
    public class MacroProcessGrundlagenAnzahlEtikettenAnlagen : MacroProcessBase
    {
        #region Protected overrides

        protected override string Name
        {
            get { return "MacroProcessGrundlagenAnzahlEtikettenAnlagen"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                int result = 0;
                string anlageVon = ConversionHelper.ToString(parameters.TryGetItem("AnlageVon").Value);
                string anlageBis = ConversionHelper.ToString(parameters.TryGetItem("AnlageBis").Value);
                string gruppeVon = ConversionHelper.ToString(parameters.TryGetItem("GruppeVon").Value);
                string gruppeBis = ConversionHelper.ToString(parameters.TryGetItem("GruppeBis").Value);
                // Anzahl is formatted into the SET clause as an integer.
                int anzahl = ConversionHelper.ToInt32(parameters.TryGetItem("Anzahl").Value);
                bool werteUeberschreiben = ConversionHelper.ToBoolean(parameters.TryGetItem("WerteUeberschreiben").Value);

                // The join to ELBELORGruppen keeps only assets whose Anlagegruppe exists as a group of
                // the same Mandant. Assets with an unknown group are never updated.
                string queryFrom = " FROM ELBELORAnlagen WITH (ReadUnCommitted) " +
                    "INNER JOIN ELBELORGruppen WITH (ReadUnCommitted) ON ELBELORGruppen.Mandant = ELBELORAnlagen.Mandant " +
                    "AND ELBELORGruppen.Gruppe = ELBELORAnlagen.Anlagegruppe";

                // The Mandant condition is always added. WHERE is therefore always present, and
                // every later filter, including the USER_Etikett check, can begin with AND.
                string queryWhere = string.Empty;
                queryWhere += string.Format(" WHERE (ELBELORAnlagen.Mandant = {0})", Mandant.Id);
                // Blank or whitespace-only bounds are skipped, so each end of both ranges is
                // optional. For example, AnlageVon "100" with the other three bounds empty adds
                // only the Anlage >= condition.
                if (!string.IsNullOrWhiteSpace(anlageVon))
                    queryWhere += " AND ELBELORAnlagen.Anlage >= " + SqlStrings.ToSqlString(anlageVon);
                if (!string.IsNullOrWhiteSpace(anlageBis))
                    queryWhere += " AND ELBELORAnlagen.Anlage <= " + SqlStrings.ToSqlString(anlageBis);
                if (!string.IsNullOrWhiteSpace(gruppeVon))
                    queryWhere += " AND ELBELORAnlagen.Anlagegruppe >= " + SqlStrings.ToSqlString(gruppeVon);
                if (!string.IsNullOrWhiteSpace(gruppeBis))
                    queryWhere += " AND ELBELORAnlagen.Anlagegruppe <= " + SqlStrings.ToSqlString(gruppeBis);

                string query = string.Empty;
                query = string.Format("UPDATE ELBELORAnlagen SET ELBELORAnlagen.USER_Etikett = {0} ", anzahl);
                query += queryFrom + queryWhere;
                // When WerteUeberschreiben is true, only rows that already have a USER_Etikett are
                // changed; when false, only rows where it is NULL. For example, Anzahl 3 with
                // false yields SET USER_Etikett = 3 ... AND (USER_Etikett IS NULL), which fills
                // only empty values.
                if (werteUeberschreiben)
                    query += " AND (ELBELORAnlagen.USER_Etikett IS NOT NULL)";
                else
                    query += " AND (ELBELORAnlagen.USER_Etikett IS NULL)";

                // The result is the affected-row count that ExecuteNonQuery reports.
                result = Mandant.MainDevice.GenericConnection.ExecuteNonQuery(query);
                // The text is appended, not assigned, and goes back together with cancel false, so
                // a successful run still carries a message.
                cancelMessage += string.Format("Es wurden {0} Datensätze im Bereich Standardanzahl Anlagen geändert\n", result);

                cancel = false;
                return parameters;

            }
            catch (Exception exc)
            {
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }

        #endregion
    }
    #endregion
}
