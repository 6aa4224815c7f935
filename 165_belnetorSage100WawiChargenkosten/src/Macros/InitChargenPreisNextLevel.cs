/*
 * This macro passes batch-price initialisation parameters to
 * ChargenpreiseHelper.InInitChargenPreisNextLevel for the current Mandant. The call is made only
 * when ConnID is non-zero. Success clears cancel. Any exception, including one from reading a
 * parameter, is logged and turned into cancel = true with its message.
 */
namespace belnetor.Sage100.Wawi.Chargenkosten.RealTimeData.Macros
{
    using Renlarex.Core.Data;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Shared;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;

    using System;

    using Renlarex.OfficeLine.Engine;

using Renlarex.Shared.RealTimeData;
using belnetor.Sage100.Integration.Logging;


    using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
    using belnetor.Sage100.Wawi.Chargenkosten.Logic;
    using belnetor.Sage100.Wawi.Chargenkosten.Helper;

    public class InitChargenPreisNextLevel : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "InitChargenPreisNextLevel";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                int connId = ConversionHelper.ToInt32(parameters.TryGetItem("ConnID")?.Value);
                // A zero ConnID returns at once. cancel and cancelMessage are then not assigned,
                // so they keep the values the caller passed in.
                if (connId ==0)
                    return parameters;

                // Unlike ConnID, these reads use .Value without ?., so if TryGetItem yields null
                // for one of them, a NullReferenceException is thrown and ends up in the catch
                // below.
                var artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("Artikelnummer").Value);
                var auspraegungID = ConversionHelper.ToInt32(parameters.TryGetItem("AuspraegungID").Value);
                var ersterZugang = ConversionHelper.ToDateTime(parameters.TryGetItem("ersterZugang").Value);
                var letzterZugang = ConversionHelper.ToDateTime(parameters.TryGetItem("letzterZugang").Value);
                var typ = ConversionHelper.ToInt16(parameters.TryGetItem("Typ").Value);

                // The helper is called only after all five values have been read and converted.
                ChargenpreiseHelper.InInitChargenPreisNextLevel(Mandant, connId, artikelnummer, auspraegungID, ersterZugang, letzterZugang, typ);
                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception e)
            {
                // The exception is not rethrown. The caller sees the failure only through cancel
                // and cancelMessage.
                TraceLog.LogException(e);

                cancel = true;
                cancelMessage = e.Message;

                return parameters;
            }
        }

        protected override void Prepare()
        {
            
        }
    }
}
