/*
 * Runs as a business process step that fills a temporary stock table through
 * MenuLagerbestandDruckenManager for the connection given by ConnId, once it has a complete set of
 * filter parameters. GetData first checks that all twelve custom parameters exist and then
 * converts each one to its expected type. It calls FillLagerbestandTempTable only when
 * AlleMarkieren is false. On every return path the incoming rows are passed through unchanged, so
 * the step's effect lies in the table it fills.
 */
using System;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.BusinessProcesses
{   
    public class BusinessProcessMenuLagerbestandDrucken : BusinessProcessBase
    {
		#region BusinessProcessMenuLagerbestandDrucken
        protected override RowSet GetData(RowSet rows)
        {
            TraceLog.LogVerbose(Name + ".GetData BEGIN");
            // A parameter counts as present when at least one entry has exactly that name, so
            // duplicates pass the check. A single missing name ends the step at once, without
            // touching the table.
            if (CustomParameters.Count(p => p.Name == "ConnId") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "ArtikelnummerVon") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "ArtikelnummerBis") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "ArtikelgruppeVon") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "ArtikelgruppeBis") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "LagerVon") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "LagerBis") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "LagerplatzVon") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "LagerplatzBis") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "Lagerbestand") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "ModeChargeSerienNr") == 0)
                return rows;
            if (CustomParameters.Count(p => p.Name == "AlleMarkieren") == 0)
                return rows;

            // Values are read only after all twelve names have been confirmed present by the
            // checks above.
            int intConnId = ConversionHelper.ToInt32(CustomParameters.TryGetItem("ConnId").Value);
            string strArtikelnummerVon = ConversionHelper.ToString(CustomParameters.TryGetItem("ArtikelnummerVon").Value);
            string strArtikelnummerBis= ConversionHelper.ToString(CustomParameters.TryGetItem("ArtikelnummerBis").Value);
            string strArtikelgruppeVon = ConversionHelper.ToString(CustomParameters.TryGetItem("ArtikelgruppeVon").Value);
            string strArtikelgruppeBis = ConversionHelper.ToString(CustomParameters.TryGetItem("ArtikelgruppeBis").Value);
            string strLagerVon = ConversionHelper.ToString(CustomParameters.TryGetItem("LagerVon").Value);
            string strLagerBis = ConversionHelper.ToString(CustomParameters.TryGetItem("LagerBis").Value);
            string strLagerplatzVon = ConversionHelper.ToString(CustomParameters.TryGetItem("LagerplatzVon").Value);
            string strLagerplatzBis = ConversionHelper.ToString(CustomParameters.TryGetItem("LagerplatzBis").Value);
            // Lagerbestand is converted to a 16-bit value because the manager receives it as a
            // short.
            short shrLagerbestand = ConversionHelper.ToInt16(CustomParameters.TryGetItem("Lagerbestand").Value);
            // The number is cast straight to ChargeSerienNrModes, so a value with no matching enum
            // member still passes through as an enum value.
            ChargeSerienNrModes modeChargeSerienNr = (ChargeSerienNrModes)ConversionHelper.ToInt16(CustomParameters.TryGetItem("ModeChargeSerienNr").Value);
            bool boolAlleMarkieren = ConversionHelper.ToBoolean(CustomParameters.TryGetItem("AlleMarkieren").Value);

            MenuLagerbestandDruckenManager objManager;
            objManager = new MenuLagerbestandDruckenManager(Mandant);
            // With AlleMarkieren true, the manager is created but no table filling happens, and
            // the step simply returns the rows.
            if (boolAlleMarkieren == false)
                objManager.FillLagerbestandTempTable(intConnId
                                            , strArtikelnummerVon
                                            , strArtikelnummerBis
                                            , strArtikelgruppeVon
                                            , strArtikelgruppeBis
                                            , strLagerVon
                                            , strLagerBis
                                            , strLagerplatzVon
                                            , strLagerplatzBis
                                            , shrLagerbestand
                                            , modeChargeSerienNr);
            TraceLog.LogVerbose(Name + ".GetData END");
            // The rows are returned exactly as received, because this step never changes the row
            // set itself.
            return rows;
        }

        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            // Returns a new, empty Row instead of computing totals from any of the three row sets.
            Row rowResult = new Row();
            return rowResult;
        }

        protected override string Name
        {
            get { return "BusinessProcessMenuLagerbestandDrucken"; }
        }

        protected override void Prepare()
        {
            
        }

        protected override void ValidateResult(BusinessProcessResult result)
        {
       
        }
		#endregion
    }
}
