/*
 * Turns address rows into label data. If a positive rpAnzahl custom parameter is present, each row
 * gets an Anschrift value and is then repeated rpAnzahl times in a new row set. Anschrift is built
 * from the row's Liefer fields, or from its Post fields when rpAbweichendePostanschrift is set and
 * those fields are filled in. Without that parameter, or with a value of zero or less, the input
 * rows are returned untouched. The remaining overrides return fixed values or have empty bodies.
 */
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using System.Linq;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.BusinessProcesses
{
    public class AdressEtikettDataSourcePrepare : BusinessProcessBase
    {
        #region Methods (4) 

        // Protected Methods (4) 

        protected override RowSet GetData(RowSet rows)
        {
            TraceLog.LogVerbose("AdressEtikettDataSourcePrepare.GetData BEGIN");

            // The parameter is looked up by name first, so its value is read and converted only
            // when rpAnzahl exists.
            if (CustomParameters.Count(p => p.Name == "rpAnzahl") == 0)
                return rows;

            var nAnzahl = ConversionHelper.ToInt32(CustomParameters.TryGetItem("rpAnzahl").Value);
            
            // A count of zero or less returns the original set, so no rows are repeated and no
            // Anschrift is written.
            if (nAnzahl <= 0)
                return rows;
		    
            bool bAbweichendePostanschrift = ConversionHelper.ToBoolean(CustomParameters.TryGetItem("rpAbweichendePostanschrift").Value);

            // New row set with the same columns
            RowSet rowsVervielfacht = new RowSet
            {
                Columns = rows.Columns,
            };		


            // Rows keep their input order and each one is appended nAnzahl times in a block. For
            // example, rows A and B with rpAnzahl 3 give A, A, A, B, B, B.
            foreach (Row row in rows)
            {
                // Get Sender
                string sAnrede = ConversionHelper.ToString(row["Anrede"]);
                string sName1 = ConversionHelper.ToString(row["Name1"]);
                string sName2 = ConversionHelper.ToString(row["Name2"]);
                string sZusatz = ConversionHelper.ToString(row["LieferZusatz"]);
                string sStrasse = ConversionHelper.ToString(row["LieferStrasse"]);
                string sLand = ConversionHelper.ToString(row["LieferLand"]);
                string sPlz = ConversionHelper.ToString(row["LieferPlz"]);
                string sOrt = ConversionHelper.ToString(row["LieferOrt"]);
                // Get Sender Postanschrift
                string sPostZusatz = ConversionHelper.ToString(row["PostZusatz"]);
                string sPostStrasse = ConversionHelper.ToString(row["PostStrasse"]);
                string sPostLand = ConversionHelper.ToString(row["PostLand"]);
                string sPostPlz = ConversionHelper.ToString(row["PostPlz"]);
                string sPostOrt = ConversionHelper.ToString(row["PostOrt"]);
              
                // format data according to address layout

                row["Anschrift"] = Mandant.AdressManager.AdressFormatter.Format(7, sAnrede, sName1, sName2, sZusatz, string.Empty, sStrasse, sLand, sPlz, sOrt, false);
                // format Postanschrift when activated
                if (bAbweichendePostanschrift )
                {
                    // The Post address replaces the Liefer-based Anschrift only when Strasse,
                    // Land, Plz and Ort are all non-blank; PostZusatz may be empty. If any of the
                    // four is blank, the Anschrift already written from the Liefer fields stays.
                    if ( !string.IsNullOrWhiteSpace(sPostStrasse) && !string.IsNullOrWhiteSpace(sPostLand) &&  !string.IsNullOrWhiteSpace(sPostPlz) &&  !string.IsNullOrWhiteSpace(sPostOrt))
                        row["Anschrift"] = Mandant.AdressManager.AdressFormatter.Format(7, sAnrede, sName1, sName2, sPostZusatz, string.Empty, sPostStrasse, sPostLand, sPostPlz, sPostOrt, false);
                    //else default to Lieferanschrift
                }


                // Add the row once per requested label.
                for (int i = 1; i <= nAnzahl; i++)
                    rowsVervielfacht.Add(row);
            }

            TraceLog.LogVerbose("AdressEtikettDataSourcePrepare.GetData END");

            // The result holds the repeated rows. Anschrift was written through the row objects of
            // the input set, so those rows carry the new value as well.
            return rowsVervielfacht;
        }

        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            // An empty Row is returned as the total line, so this process produces no totals for
            // the label data.
            return new Row();
        }


        protected override string Name
        {
            get { return "AdressEtikettDataSourcePrepare"; }
        }

        protected override void Prepare()
        { }

        protected override void ValidateResult(BusinessProcessResult result)
        { }
        #endregion Methods 
    }
}
