/*
 * Extends the base DispobestandBelege result with Belegart, Belegkennzeichen, Standort and
 * matching user-defined fields per document, and can narrow the rows to one Standort. GetData
 * takes the base rows and, by the Erfassungsart parameter, enriches them through GetVerkauf or
 * GetEinkauf. If a mandant property is set, it then filters them through FilterByStandort against
 * the fourth drilldown parent key. Each step logs any exception and hands back the set it
 * received.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Module.RealTimeData;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Wawi.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess
{
    /// <summary>
    /// Disdispobelege = Dispobestandbelege um den Standort erweitert
    /// </summary>
    public class DisDispoBestandBelege : DispobestandBelege
    {

        /// <summary>
        /// Order matters: the filter reads the Standort column that the enrichment fills, so it
        /// runs afterwards. For Erfassungsart values other than 4000 and 4100, no enrichment runs,
        /// and the filter sees whatever Standort the base rows carry.
        /// </summary>
        protected override RowSet GetData(RowSet rows)
        {
            TraceLog.LogVerbose("DisDispoBestandBelege.GetData BEGIN ");

            RowSet Return = base.GetData(rows);

            TraceLog.LogVerbose("DisDispoBestandBelege.GetData " + "Rows.Count: " + Return.Count.ToString());

            int Erfassungsart = ConversionHelper.ToInt32(Parameters.TryGetItem("Erfassungsart").Value);
            // Read as a boolean from mandant property 250200516. When false, rows are returned
            // unfiltered.
            bool pStandortBeruecksichtigen = ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(250200516));
            string StandortSelected = Drilldown.Keys.ParentKey4.Value;

            // Erfassungsart: 4000 (Verkauf)
            if (Erfassungsart == 4000) Return = GetVerkauf(Return);
            // Erfassungsart: 4100 (Einkauf)
            else if (Erfassungsart == 4100) Return = GetEinkauf(Return);

            if (pStandortBeruecksichtigen) Return = FilterByStandort(Return, StandortSelected);

            TraceLog.LogVerbose("DisDispoBestandBelege.GetData " + "Return Rows.Count: " + Return.Count.ToString());
            TraceLog.LogVerbose("DisDispoBestandBelege.GetData END ");
            return Return;
        }

        private RowSet GetVerkauf(RowSet rows)
        {
            TraceLog.LogVerbose("DisDispoBestandBelege.GetVerkauf BEGIN ");
            try
            {
                foreach (Row row in rows)
                {
                    // One entity lookup per row, by BelID and mandant ID. EKBelege.GetItem below
                    // takes the same two values in the opposite order.
                    VKBelegeItem item = Mandant.MainDevice.Entities.VKBelege.GetItem(ConversionHelper.ToInt32(row["BelID"]), Mandant.Id);

                    row.Fill("Belegart", item.Belegart);
                    row.Fill("Belegkennzeichen", item.Belegkennzeichen);
                    // A blank USER_Standort stays blank here. FilterByStandort still keeps such
                    // rows when the selection is "ohne".
                    row.Fill("Standort", ConversionHelper.ToString(item.UserDefinedFields["USER_Standort"].Value));

                    FillUserFields(row, item.UserDefinedFields, "KHKVKBelege");
                }

                return rows;
            }
            catch (Exception e)
            {
                // A failure on any row ends the loop. Rows filled so far keep their values, and
                // the same set is returned below.
                TraceLog.LogException(e);
            }
            finally
            {
                TraceLog.LogVerbose("DisDispoBestandBelege.GetVerkauf END ");
            }
            return rows;
        }

        private RowSet GetEinkauf(RowSet rows)
        {
            TraceLog.LogVerbose("DisDispoBestandBelege.GetEinkauf BEGIN ");
            try
            {
                foreach (Row row in rows)
                {

                    string userID = Drilldown.Keys.ParentKey1.Value;
                    int mandantId = ConversionHelper.ToInt32(Drilldown.Keys.ParentKey2.Value);

                    EKBelegeItem item = Mandant.MainDevice.Entities.EKBelege.GetItem(Mandant.Id, ConversionHelper.ToInt32(row["BelID"]));

                    row.Fill("Belegart", item.Belegart);
                    row.Fill("Belegkennzeichen", item.Belegkennzeichen);

                    string standort = ConversionHelper.ToString(item.UserDefinedFields["USER_Standort"].Value);

                    // Blank purchase locations become "ohne", so they pass the plain equality test
                    // when "ohne" is selected.
                    if (string.IsNullOrWhiteSpace(standort)) standort = "ohne";

                    row.Fill("Standort", standort);

                    FillUserFields(row, item.UserDefinedFields, "KHKEKBelege");

                }

                return rows;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
            }
            finally
            {
                TraceLog.LogVerbose("DisDispoBestandBelege.GetEinkauf END ");
            }

            return rows;

        }

        private RowSet FilterByStandort(RowSet rows, string standort)
        {
            TraceLog.LogVerbose("DisDispoBestandBelege.FilterByStandort BEGIN ");
            try
            {

                // Collects matches into a new set rather than removing from the one being
                // enumerated.
                RowSet rs = new RowSet();

                foreach (Row row in rows)
                {
                    string Istandort = ConversionHelper.ToString(row["Standort"]);
                    // Comparison is exact and case-sensitive. With selection Nord, rows Nord are
                    // kept and nord or blank rows are dropped. With selection ohne, rows stored as
                    // ohne and blank rows are both kept.
                    if (!string.IsNullOrWhiteSpace(Istandort) && Istandort == standort)
                        rs.Add(row);
                    else if (string.IsNullOrWhiteSpace(Istandort) && standort == "ohne")
                        rs.Add(row);
                }

                return rs;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
            }
            finally
            {
                TraceLog.LogVerbose("DisDispoBestandBelege.FilterByStandort END ");
            }


            // Reached only after an exception, so the caller then gets the unfiltered input.
            return rows;
        }

        /// <summary>
        /// Copies each user-defined field value into the row under the field's own name, only when
        /// RowStructure has a column of that name. Fields without such a column are skipped.
        /// </summary>
        private void FillUserFields(Row row, UserDefinedFieldValueCollection userDefinedFields, string table)
        {
            foreach (UserDefinedFieldValue userfield in userDefinedFields)
            {
                string name = table + "_" + userfield.Name;

                if (RowStructure.Any(p => p.Name == userfield.Name))
                {
                    row.Fill(userfield.Name, userfield.Value);
                }
            }
        }




    }
}
