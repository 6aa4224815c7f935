/*
 * Supports Lagerplatz label printing through three methods chosen by _Methode: validating the
 * von/bis Lagerplatz range, and loading or saving the user's report and printer choice as Mandant
 * user preferences. Execute stores the method name for tracing, dispatches, and then resets cancel
 * and cancelMessage, so on normal return only the parameter values a branch wrote reach the
 * caller. Both preference handlers share one preference path and the parameter names Bericht and
 * Drucker, so a value saved by the set handler is what the get handler returns. Unknown method
 * names pass the parameters through.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.Etikettierung.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    #region Klasse MacroProcessLagerplatzEtikettendruck
    public class MacroProcessLagerplatzEtikettendruck : MacroProcessBase
    {
        /// <summary>
        /// Execute writes this before dispatching; it is read only in trace messages.
        /// </summary>
        private string _method;
        #region Protected overrides

        protected override string Name
        {
            // The trace lines show this string, not the class name.
            get { return "MacroProcessEtikettendruckLagerbestand"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                _method = ConversionHelper.ToString(parameters.TryGetItem("_Methode").Value);
                TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method);

                // Methodenbasierter Aufruf
                switch (_method)
                {
                    case "LagerplatzEtikettendruckValidateLagerplatzVonBis":
                        parameters = LagerplatzEtikettendruckValidateLagerplatzVonBis(parameters, ref cancel, ref cancelMessage);
                        break;
                    case "LagerplatzEtikettendruckHandleGetPreferences":
                        parameters = HandleGetPreferences(parameters, ref cancel, ref cancelMessage);
                        break;
                    case "LagerplatzEtikettendruckHandleSetPreferences":
                        parameters = HandleSetPreferences(parameters, ref cancel, ref cancelMessage);
                        break;
                }

                // This runs after every branch and replaces the cancel state and message set by
                // the validation or preference handlers. Only the parameter values those handlers
                // wrote are passed back.
                cancel = false;
                cancelMessage = string.Empty;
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
            TraceLog.LogVerbose("CALL " + Name + " Prepare");
        }

        /// <summary>
        /// Validiert die von/bis Lagerplatzfelder
        /// </summary>
        /// <param name="parameters"></param>
        /// <param name="cancel"></param>
        /// <param name="cancelMessage"></param>
        /// <returns></returns>
        public NamedParameters LagerplatzEtikettendruckValidateLagerplatzVonBis(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " BEGIN ");
            try
            {
                // Both bounds are compared as integers, so 9 and 10 compare numerically rather
                // than as text.
                int lagerplatzVon = ConversionHelper.ToInt32(parameters.TryGetItem("_LagerplatzVon").Value);
                int lagerplatzBis = ConversionHelper.ToInt32(parameters.TryGetItem("_LagerplatzBis").Value);

                // An inverted range is corrected by raising Bis to Von; for example, Von 12 and
                // Bis 5 come back as 12 and 12. Equal bounds pass unchanged.
                if (lagerplatzVon > lagerplatzBis)
                {
                    cancel = true;
                    cancelMessage = "Lagerplatz bis muss größer sein als Lagerplatz von!";
                    lagerplatzBis = lagerplatzVon;
                }

                // Both values are written back as strings even when nothing changed, so the fields
                // always receive the integer form of their input.
                parameters.TryGetItem("_LagerplatzVon").Value = ConversionHelper.ToString(lagerplatzVon);
                parameters.TryGetItem("_LagerplatzBis").Value = ConversionHelper.ToString(lagerplatzBis);

                TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " END ");
                return parameters;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        private NamedParameters HandleGetPreferences(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // The Mandant comes from the connection info of the current Context, not from the
                // Mandant property the other macro processes use.
                Mandant mandant = OfficeLineConnectionInfo.GetConnectionInfo(Context).Mandant;
                // Both values are read from the same preference path that HandleSetPreferences
                // writes, under the keys Bericht and Drucker.
                var bericht = ConversionHelper.ToString(mandant.Benutzer.GetPreference("Wawi", "Form", "belnetor Etikettierubg.Lagerplatzetiketten drucken", "Bericht"));
                var drucker = ConversionHelper.ToString(mandant.Benutzer.GetPreference("Wawi", "Form", "belnetor Etikettierubg.Lagerplatzetiketten drucken", "Drucker"));
                // Parameter hinzufügen wenn dieser nicht existieren sollte
                if (!parameters.Any(p => p.Name == "Bericht"))
                    parameters.Add(new NamedParameter("Bericht", bericht.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Text));
                // Missing parameters are added first so the TryGetItem assignments below find an
                // item. Names are matched exactly with ==.
                if (!parameters.Any(p => p.Name == "Drucker"))
                    parameters.Add(new NamedParameter("Drucker", drucker.ToString(), Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Text));

                //Wert zuweisen
                parameters.TryGetItem("Bericht").Value = bericht.ToString();
                // Existing parameters are overwritten, so the stored preference always replaces
                // whatever value the caller sent.
                parameters.TryGetItem("Drucker").Value = drucker.ToString();

                cancel = false;
                cancelMessage = string.Empty;
                return parameters;

            }
            catch (Exception exc)
            {
                // The cancel state set here is reset by Execute once this returns, so a failure
                // reaches the caller without a message.
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }

        private NamedParameters HandleSetPreferences(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                Mandant mandant = OfficeLineConnectionInfo.GetConnectionInfo(Context).Mandant;
                // These names have no underscore prefix, unlike the other parameters, and match
                // the names HandleGetPreferences fills.
                var bericht = ConversionHelper.ToString(parameters.TryGetItem("Bericht").Value);
                var drucker = ConversionHelper.ToString(parameters.TryGetItem("Drucker").Value);
                // Bericht is saved before Drucker, so if the second call throws, the first value
                // stays saved.
                mandant.Benutzer.SetPreference("Wawi", "Form", "belnetor Etikettierubg.Lagerplatzetiketten drucken", "Bericht", bericht.ToString());
                mandant.Benutzer.SetPreference("Wawi", "Form", "belnetor Etikettierubg.Lagerplatzetiketten drucken", "Drucker", drucker.ToString());

                cancel = false;
                cancelMessage = string.Empty;
                return parameters;

            }
            catch (Exception exc)
            {
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }
        #endregion
    }
    #endregion
}
