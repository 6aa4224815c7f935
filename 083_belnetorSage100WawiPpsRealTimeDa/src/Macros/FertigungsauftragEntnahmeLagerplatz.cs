/*
 * Handles three actions on a production order's withdrawal storage location, chosen by _Method. It
 * can clear the location stored in the user's preferences, store a chosen location ID with its
 * short name there, or pass the ID to FertigungsauftragManager.ExecuteProduktionslagerFestlegen.
 * All three require the parameters _Method, BelID and Lagerplatz and a non-zero BelID. The two
 * preferences under Pps, Form, selEntnahmeLagerplatz are the state shared by the clear and store
 * actions. Exceptions are logged and turned into cancel with their message.
 */
namespace belnetor.Sage100.Wawi.Pps.RealTimeData.Macros
{
    #region using

    using belnetor.Sage100.Wawi.Pps.BusinessLogic;
    using belnetor.Sage100.Wawi.Pps.RealTimeData.Properties;

    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Data.Entities.Main;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;

    using System;
    using System.Linq;

    using belnetor.Sage100.Integration.Logging;

    #endregion
   
    /// <summary>
    /// The fertigungsauftrag entnahme lagerplatz.
    /// </summary>
    public class FertigungsauftragEntnahmeLagerplatz : MacroProcessBase
    {
        #region properties

        #region Overrides of MacroProcessBase

        protected override string Name => "FertigungsauftragEntnahmeLagerplatz";

        #endregion

        #endregion
        #region Methods

        #region Overrides of MacroProcessBase

        /// <summary>
        /// The execute.
        /// </summary>
        /// <param name="parameters">
        /// The parameters.
        /// </param>
        /// <param name="cancel">
        /// The cancel.
        /// </param>
        /// <param name="cancelMessage">
        /// The cancel message.
        /// </param>
        /// <returns>
        /// The <see cref="NamedParameters"/>.
        /// </returns>
        /// <exception cref="ArgumentNullException">
        /// </exception>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // These checks only test that a parameter with the name exists, not its value. The
                // thrown exception is caught below, and its message becomes cancelMessage.
                if (!parameters.Any(p => p.Name == "_Method")) throw new ArgumentNullException("_Method");
                if (!parameters.Any(p => p.Name == "BelID")) throw new ArgumentNullException("BelID");
                if (!parameters.Any(p => p.Name == "Lagerplatz")) throw new ArgumentNullException("Lagerplatz");
                
                var execMethod = ConversionHelper.ToString(parameters.TryGetItem("_Method").Value);

                var belId = parameters.TryGetItem("BelID").Value.ToInt32();

                // Lagerplatz must be present even for the open action, which does not use its
                // value.
                var lagerPlatzId = parameters.TryGetItem("Lagerplatz").Value.ToInt32();

                // This is checked before the switch, so even opening requires a chosen order; the
                // German text is returned as cancelMessage.
                if (belId == 0)
                {
                    cancel = true;
                    cancelMessage = "Es wurde kein Fertigungsauftrag ausgewählt.";
                    return parameters;
                }

                switch (execMethod)
                {
                    case "OpenEntnahmeLagerplatz":
                        {
                            // Both entries are set to empty, so a fresh selection starts without a
                            // stored location.
                            this.Mandant.Benutzer.SetPreference(
                             "Pps",
                             "Form",
                             "selEntnahmeLagerplatz",
                             "Lagerplatz",
                             string.Empty);
                            this.Mandant.Benutzer.SetPreference(
                             "Pps",
                             "Form",
                             "selEntnahmeLagerplatz",
                             "LagerplatzKurzbezeichnung",
                             string.Empty);
                            break;
                        }

                    case "RefreshEntnahmeLagerplatz":
                        {
                            string lagerPlaetzeKurzBez = string.Empty;
                            // The location is looked up for the current client. If none matches,
                            // the short name stays empty while the ID is still stored.
                            LagerplaetzeItem lagerpItem = this.Mandant.MainDevice.Entities.Lagerplaetze.GetItem(lagerPlatzId, this.Mandant.Id);
                            if (lagerpItem != null)
                                lagerPlaetzeKurzBez = lagerpItem.KurzbezeichnungValue;

                            // The ID is stored as its decimal string, and the two entries are
                            // overwritten together so they stay in step.
                            this.Mandant.Benutzer.SetPreference(
                             "Pps",
                             "Form",
                             "selEntnahmeLagerplatz",
                             "Lagerplatz",
                             lagerPlatzId.ToString());
                            this.Mandant.Benutzer.SetPreference(
                             "Pps",
                             "Form",
                             "selEntnahmeLagerplatz",
                             "LagerplatzKurzbezeichnung",
                             lagerPlaetzeKurzBez);
                            break; 
                        }

                    case "ExecuteEntnahmeLagerplatz":
                        {

                            // A location ID of 0 skips the call without cancel, so the macro
                            // reports success with nothing done.
                            if (lagerPlatzId != 0)
                            {
                                FertigungsauftragManager ferAufBuss = new FertigungsauftragManager();
                                ferAufBuss.ExecuteProduktionslagerFestlegen(this.Mandant, belId, lagerPlatzId);
                            }
                            break;
                        }
                }

                // An unknown method name also reaches this point; it does nothing and reports no
                // cancel.
                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch(Exception exc)
            {
                // The exception is written to the trace log before only its message is returned.
                TraceLog.LogException(exc);
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }

        #endregion

        /// <summary>
        /// The prepare.
        /// </summary>
        protected override void Prepare()
        {
        }

        #endregion
    }
}
