/*
 * Drives label printing from stock levels through four method calls that share a connection id
 * passed in the parameters. Initialize obtains a new connection id and the report and printer
 * configured for the current user, and returns them to the caller. MarkAll and UnMarkAll change
 * the selection for that connection id. PreparePrint builds a print job from the selection and
 * returns the job id together with the report, printer and connection id. Each call creates its
 * own MenuLagerbestandDruckenManager, so nothing carries over between calls except what the caller
 * passes back in the parameters.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Shared.RealTimeData.Tools;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    /// <summary>
    /// DE: MacroProcess MacroProcessEtikettendruckLagerbestand
    /// </summary>
    public class MacroProcessEtikettendruckLagerbestand : MacroProcessBase
    {
        /// <summary>
        /// Set by Execute on each call and used only in the handlers' trace lines. A handler called
        /// directly without Execute logs whatever value the last call left.
        /// </summary>
        private string _method;
        protected override string Name => nameof(MacroProcessEtikettendruckLagerbestand);

        /// <summary>
        /// Unknown method names fall through, since there is no default, and return the parameters
        /// unchanged. On success cancel is reset to false and the message cleared. On an exception
        /// cancel becomes true, cancelMessage takes the exception message, and the parameters are
        /// returned rather than thrown. The handlers rethrow without logging, so this message is
        /// the only report of the error.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                _method = parameters.TryGetItem(CommonParameters.METHODE).Value.AsString();
                TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method);
                // IMPORTANT NOTE: Always extend existing macros (this won't result in a build error within the macro) - never create a new one for extensions
                switch (_method)
                {
                    case EtikettendruckMethods.LagerbestandEtikettendruckInitialze:
                        parameters = LagerbestandEtikettendruckInitialze(parameters, ref cancel, ref cancelMessage);
                        break;
                    case EtikettendruckMethods.LagerbestandEtikettendruckPreparePrint:
                        parameters = LagerbestandEtikettendruckPreparePrint(parameters, ref cancel, ref cancelMessage);
                        break;
                    case EtikettendruckMethods.LagerbestandEtikettendruckMarkAll:
                        parameters = LagerbestandEtikettendruckMarkAll(parameters, ref cancel, ref cancelMessage);
                        break;
                    case EtikettendruckMethods.LagerbestandEtikettendruckUnMarkAll:
                        parameters = LagerbestandEtikettendruckUnMarkAll(parameters, ref cancel, ref cancelMessage);
                        break;
                }
                cancel = false;
                cancelMessage = string.Empty;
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
            TraceLog.LogVerbose("CALL " + Name + " Prepare");
        }
        /// <summary>
        /// Runs first in the sequence, because it creates the connection id that the other three
        /// methods read from _CONNID.
        /// </summary>
        public NamedParameters LagerbestandEtikettendruckInitialze(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " BEGIN ");
            try
            {
                EtikettModes _etikettMode = EtikettModes.WareneingangEtikettCommon;
                EtikettTypen _etikettTyp = EtikettTypen.WareneingangEtikett;
                EtikettConfig _etikettConfig = new EtikettConfig();

                string _benutzerName = Mandant.Benutzer.Name.AsString();
                // A new connection id is taken here and written to _CONNID as a string, so the
                // caller has to send it back on later calls.
                long _connId = BasicFunctions.GetConnId();
                parameters.TryGetItem(CommonParameters._CONNID).Value = _connId.ToString();
                // Only the first configuration matching client, user, mode and label type is used.
                // When none exists, the null-conditional accesses write null into _BERICHT and
                // _DRUCKER instead of failing.
                _etikettConfig = EtikettConfigData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, _benutzerName, _etikettMode, _etikettTyp).FirstOrDefault();
                parameters.TryGetItem(CommonParameters._BERICHT).Value = _etikettConfig?.Report;
                parameters.TryGetItem(CommonParameters._DRUCKER).Value = _etikettConfig?.Printer;
                TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " END ");
                return parameters;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Builds the print job for the connection's selection. The incoming _DRUCKJOBID is read
        /// but then replaced by the id the manager returns.
        /// </summary>
        public NamedParameters LagerbestandEtikettendruckPreparePrint(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " BEGIN ");
            try
            {
                // This key is a literal string, not a CommonParameters constant, and the short
                // value is cast directly to ChargeSerienNrModes.
                ChargeSerienNrModes _chargenSNRModus = (ChargeSerienNrModes)(parameters.TryGetItem("_ChargeSerienNrMode").Value.AsShort());
                int _connId = parameters.TryGetItem(CommonParameters._CONNID).Value.AsInt32();
                bool _vorschau = parameters.TryGetItem(CommonParameters._VORSCHAU).Value.AsBoolean();
                int _druckJobId = parameters.TryGetItem(CommonParameters._DRUCKJOBID).Value.AsInt32();
                string _berichtName = parameters.TryGetItem(CommonParameters._BERICHT).Value.AsString(); ;
                string _druckerName = parameters.TryGetItem(CommonParameters._DRUCKER).Value.AsString(); ;
                MenuLagerbestandDruckenManager _etikettenDruckManager = new MenuLagerbestandDruckenManager(Mandant);
                // Report, printer and connection id are passed without ref, so the writes below
                // return the values read above, converted back to strings, together with the new
                // job id.
                _druckJobId = _etikettenDruckManager.LagerbestandEtikettendruckPreparePrint(_connId, _berichtName, _druckerName, _vorschau, _chargenSNRModus);
                parameters.TryGetItem(CommonParameters._BERICHT).Value = _berichtName;
                parameters.TryGetItem(CommonParameters._DRUCKER).Value = _druckerName;
                parameters.TryGetItem(CommonParameters._DRUCKJOBID).Value = _druckJobId.AsString();
                parameters.TryGetItem(CommonParameters._CONNID).Value = _connId.AsString();
                TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " END ");
                return parameters;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        public NamedParameters LagerbestandEtikettendruckMarkAll(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " BEGIN ");
            try
            {
                int _connId = parameters.TryGetItem(CommonParameters._CONNID).Value.AsInt32();
                MenuLagerbestandDruckenManager _etikettenDruckManager = new MenuLagerbestandDruckenManager(Mandant);
                // Marks all entries of the selection that belong to the given connection id.
                _etikettenDruckManager.LagerbestandMarkAll(_connId);
                TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " END ");
                return parameters;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        public NamedParameters LagerbestandEtikettendruckUnMarkAll(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " BEGIN ");
            try
            {
                int _connId = parameters.TryGetItem(CommonParameters._CONNID).Value.AsInt32();
                MenuLagerbestandDruckenManager _etikettenDruckManager = new MenuLagerbestandDruckenManager(Mandant);
                // Reverses MarkAll for the same connection id.
                _etikettenDruckManager.LagerbestandUnMarkAll(_connId);
                TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " END ");
                return parameters;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
