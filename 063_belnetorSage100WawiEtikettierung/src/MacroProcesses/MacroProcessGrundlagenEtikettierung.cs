/*
 * Reports whether RVB is installed. Execute reads _Methode and, for "CheckRVBInstallation", asks
 * BuildEngineFactory.HasRVB and writes the answer into _HasRVBInstalled as the text "TRUE" or
 * "FALSE". Every step is traced at verbose level, with the method name kept in a field so the
 * check method can include it in its trace lines. Any other _Methode value returns the parameters
 * unchanged.
 */
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Integration.BuildEngine;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    #region Klasse MacroProcessGrundlagenEtikettierung
    /// <summary>
    /// Grundlagen Etikettierung: Prüfung der RVB-Installation
    /// </summary>
    public class MacroProcessGrundlagenEtikettierung : MacroProcessBase
    {
        /// <summary>
        /// Execute sets this before dispatching. CheckRVBInstallation only reads it for tracing, so
        /// a direct call traces whatever value was left from before.
        /// </summary>
        private string _method;

        #region Protected overrides

        protected override string Name
        {
            get { return "MacroProcessGrundlagenEtikettierung"; }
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
                    case "CheckRVBInstallation":
                        parameters = CheckRVBInstallation(parameters, ref cancel, ref cancelMessage);
                        break;
                }

                // This runs after every branch, so a successful call always ends with cancel false
                // and an empty message, whatever the check method set.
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
        /// Prüft ob RVB installiert ist
        /// </summary>
        /// <param name="parameters"></param>
        /// <param name="cancel"></param>
        /// <param name="cancelMessage"></param>
        /// <returns></returns>
        public NamedParameters CheckRVBInstallation(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " BEGIN ");
            try
            {
                // The incoming value is overwritten on the next line, so the result depends only
                // on HasRVB and not on what the caller sent.
                bool hasRVB = ConversionHelper.ToBoolean(parameters.TryGetItem("_HasRVBInstalled").Value);
                hasRVB = BuildEngineFactory.HasRVB();
                // The answer is stored as an upper-case string, not as a boolean.
                if (hasRVB)
                    parameters.TryGetItem("_HasRVBInstalled").Value = "TRUE";
                else
                    parameters.TryGetItem("_HasRVBInstalled").Value = "FALSE";

                TraceLog.LogVerbose("CALL " + Name + " Execute::_Method:=" + _method + " END ");
                return parameters;
            }
            catch (Exception e)
            {
                // Rethrowing hands the exception to Execute's catch, which turns it into a cancel
                // carrying the message.
                throw e;
            }
        }
        #endregion
    }
    #endregion
}
