/*
 * Imports forecast files by filename, choosing a CSV import or an XML import by month or by week
 * from the "_Method" parameter. Each handler builds a VorhersagenImportManager for the file and
 * calls Validate, then runs Prepare and Éxecute only if validation passed. Recorded errors become
 * a cancel with their summary. The parameter set is returned as received, so cancel and
 * cancelMessage carry the only result.
 */
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using System;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Wawi.AbsatzplanKI.BusinessLogic;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.AbsatzplanKI.RealTimeData.MacroProcesses
{
    public class MacroProcessVorhersageImport : MacroProcessBase
    {
        protected override string Name => nameof(MacroProcessVorhersageImport);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {

            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                var method = parameters.TryGetItem("_Method").Value;

                
                // A method name that matches no case returns with cancel false and nothing
                // imported.
                switch (method)
                {
                    case "ImportVorhersageCSV":
                        parameters = HandleVorhersageImportCSV(parameters, ref cancel, ref cancelMessage);  
                        break;

                    case "ImportVorhersageXmlMonat":

                        // The two XML cases differ only in the mode string passed to Prepare: "m"
                        // for Monat and "w" for Woche.
                        parameters = HandleVorhersageImportXml(parameters, "m", ref cancel, ref cancelMessage);
                        break;

                    case "ImportVorhersageXmlWoche":

                        parameters = HandleVorhersageImportXml(parameters, "w", ref cancel, ref cancelMessage);
                        break;

                }

                return parameters;
            }
            catch (Exception ex)

            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {

        }

        /// <summary>
        /// This handler has its own try/catch, so an exception inside the import is reported
        /// through cancel like a recorded error and never reaches the outer catch.
        /// </summary>
        private NamedParameters HandleVorhersageImportCSV(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {

            try
            {

                var filename = parameters.TryGetItem("_Filename").Value;

                VorhersagenImportManager importManager = new VorhersagenImportManager(Mandant, Context, filename);

                if (importManager.Validate())
                {
                    // The CSV path calls Prepare without a mode, unlike the XML handler.
                    importManager.Prepare();
                    importManager.Éxecute();
                }

                // This check runs even when Validate failed, so errors recorded by Validate
                // surface the same way as import errors.
                if (importManager.Errors.Count > 0)
                {
                    cancel = true;
                    cancelMessage = importManager.Errors.GetDescriptionSummary();
                }

                return parameters;
            }
            catch (Exception ex)

            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }

        }


        /// <summary>
        /// importModus is passed unchanged to Prepare; this handler does not check its value.
        /// </summary>
        private NamedParameters HandleVorhersageImportXml(NamedParameters parameters, string importModus, ref bool cancel, ref string cancelMessage)
        {

            try
            {

                var filename = parameters.TryGetItem("_Filename").Value;

                VorhersagenImportManager importManager = new VorhersagenImportManager(Mandant, Context, filename);

                if (importManager.Validate())
                {
                    importManager.Prepare(importModus);
                    importManager.Éxecute();
                }

                if (importManager.Errors.Count > 0)
                {
                    cancel = true;
                    cancelMessage = importManager.Errors.GetDescriptionSummary();
                }

                return parameters;
            }
            catch (Exception ex)

            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }

        }

    }
}
