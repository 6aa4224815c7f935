/*
 * Runs an export of sales-planning data for the macro process. The "_Method" parameter picks the
 * action, and results go back through the same parameter set. One case looks up a user's mail and
 * description. One reports the manager's zip filename. "ExportAbsatz" reads the filter, revenue
 * mode, user details and model flags, then passes them to AbsatzExportManager in the order
 * Validate, Prepare, Execute. Failures come back through cancel and cancelMessage, not exceptions:
 * manager errors are summarised, and any caught exception supplies its message.
 */
using static belnetor.AbsatzplanKI.abaEnum;
using belnetor.AbsatzplanKI.Entities;
using belnetor.Sage100.Wawi.AbsatzplanKI.BusinessLogic;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.AbsatzplanKI.RealTimeData.MacroProcesses
{
    public class MacroProcessAbsatzExport : MacroProcessBase
    {
        protected override string Name => nameof(MacroProcessAbsatzExport);

        /// <summary>
        /// Returns the parameters object it received, with result keys written into it. A method
        /// name that matches no case leaves it untouched, with cancel false.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // These are cleared first, so a run that records no error reports success whatever
                // values the caller passed in.
                cancel = false;
                cancelMessage = string.Empty;

                var method = parameters.TryGetItem("_Method").Value;

                // This two-argument manager serves only the zip-filename query; the export case
                // replaces it with one built for the caller's full zip path.
                AbsatzExportManager exportManager = new AbsatzExportManager(Mandant, Context);

                belnetor.Sage100.Integration.Logging.TraceLog.LogVerbose($"MacroProcessAbsatzExport.Execute BEGIN {method}");

                switch (method)
                {

                    // UserName in Data-Parametern: Default User vom RealTimeData
                    case "GetExportAbsatzUserData":
                        var userName = ConversionHelper.ToString(parameters.TryGetItem("UserName").Value);

                        USysSecurityUserItem security = Mandant.MainDevice.Entities.USysSecurityUser.GetItem(userName);


                        parameters.TryGetItem("UserMail").Value = ConversionHelper.ToString(security.EMailValue);
                        parameters.TryGetItem("UserNameBezeichnung").Value = ConversionHelper.ToString(security.DescriptionValue);

                        break;

                    case "GetExportAbsatzZipFilename":
                        
                        parameters.TryGetItem("_ZipFilename").Value = exportManager.ExportZipFilename;

                        break;

                    case "ExportAbsatz":

                        #region Parameterabfrage

                        string fullZipFilename = parameters.TryGetItem("_ZipFullFilename").Value;
                        // Both modes arrive as text and are cast from their integer value. The
                        // cast accepts any integer, and a filter mode that matches neither case
                        // below leaves only the active-article flag set on the filter.
                        AbsatzplanExportFilterModus exportFilterModus = (AbsatzplanExportFilterModus)ConversionHelper.ToInt32(parameters.TryGetItem("_ExportFilterModus").Value);
                        AbsatzplanUmsatzExportModus umsatzModus = (AbsatzplanUmsatzExportModus)ConversionHelper.ToInt32(parameters.TryGetItem("_UmsatzExportModus").Value);

                        FilterItem filter = new FilterItem();
                        filter.NurAktiveArtikel = ConversionHelper.ToBoolean(parameters.TryGetItem("_NurAktiveArtikel").Value);

                        switch (exportFilterModus)
                        {
                            case AbsatzplanExportFilterModus.Auswahl:

                                // Auswahl takes the ArtikelnummerAuspraegungId of the selected row
                                // instead of any number or group range.
                                filter.Artikelauswahl = ConversionHelper.ToString(parameters.TryGetItem("$Me($IndexSelected).ArtikelnummerAuspraegungId").Value);

                                break;

                            case AbsatzplanExportFilterModus.Filter:

                                // Filter mode uses article-number and article-group ranges
                                // instead; in Auswahl mode these stay unset.
                                filter.ArtikelnummerVon = ConversionHelper.ToString(parameters.TryGetItem("_ArtikelnummerVon").Value);
                                filter.ArtikelnummerBis = ConversionHelper.ToString(parameters.TryGetItem("_ArtikelnummerBis").Value);
                                filter.ArtikelgruppeVon = ConversionHelper.ToString(parameters.TryGetItem("_ArtikelgruppeVon").Value);
                                filter.ArtikelgruppeBis = ConversionHelper.ToString(parameters.TryGetItem("_ArtikelgruppeBis").Value);

                                break;
                        }
                                                
                        // User details and the chosen model flags travel with the export as its
                        // configuration. Each flag is read as a boolean from its own key.
                        XmlExportConfigItem xmlExportParams = new XmlExportConfigItem
                        {
                            User = new XmlExportConfigUserItem
                            {
                                Name = ConversionHelper.ToString(parameters.TryGetItem("_UserName").Value),
                                NameDesc = ConversionHelper.ToString(parameters.TryGetItem("_UserNameBezeichnung").Value),
                                Company = ConversionHelper.ToString(parameters.TryGetItem("_UserCompany").Value),
                                Mail = ConversionHelper.ToString(parameters.TryGetItem("_UserMail").Value)
                            },
                            Models = new XmlExportConfigModelsItem
                            {
                                DeepLearning = ConversionHelper.ToBoolean(parameters.TryGetItem("_ModelDeepLearning").Value),
                                ARIMA = ConversionHelper.ToBoolean(parameters.TryGetItem("_ModelARIMA").Value),
                                SARIMAX = ConversionHelper.ToBoolean(parameters.TryGetItem("_ModelSARIMAX").Value),
                                XGB = ConversionHelper.ToBoolean(parameters.TryGetItem("_ModelXGB").Value),
                                HWES = ConversionHelper.ToBoolean(parameters.TryGetItem("_ModelHWES").Value),
                                EnsembleMean = ConversionHelper.ToBoolean(parameters.TryGetItem("_ModelEnsembleMean").Value),
                                GAM = ConversionHelper.ToBoolean(parameters.TryGetItem("_ModelGAM").Value)
                            }
                        };

                        #endregion

                        // This manager is rebuilt with the full zip path from the caller, so the
                        // export runs on this instance and not on the two-argument one above.
                        exportManager = new AbsatzExportManager(Mandant, Context, fullZipFilename);

                        // Each step runs only when the one before returned true, so a failed
                        // validation skips both preparation and export.
                        if (exportManager.Validate())
                            if (exportManager.Prepare(filter, exportFilterModus, umsatzModus, xmlExportParams))
                                exportManager.Execute();

                        // Errors is read whichever step stopped the chain. Any entry turns the run
                        // into a cancel, with the summarised descriptions as the message.
                        if (exportManager.Errors.Count > 0)
                        {
                            cancel = true;
                            cancelMessage = exportManager.Errors.GetDescriptionSummary();
                        }
                        else
                        {
                            // The blob filename is handed back only when no error was recorded.
                            parameters.TryGetItem("_ZipBlobFilename").Value = exportManager.ExportBlobZipFilename;
                        }


                        break;


                }

                return parameters;
            }
            catch (Exception ex)

            {
                // Any exception, including one thrown inside the manager, ends as a cancel
                // carrying its message. Values already written into parameters above stay in the
                // returned set.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Empty: all the work happens in Execute.
        /// </summary>
        protected override void Prepare()
        {

        }

    }
}
