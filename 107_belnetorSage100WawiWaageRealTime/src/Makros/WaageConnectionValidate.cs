/*
 * Checks a scale connection before the macro goes on. It reads "_WaageId" and gets the scale from
 * WaageProviderFactory using the user name, the underlying database connection and the client id.
 * It then asks the scale for a weighing and cancels with the error message unless the result is
 * OK. On success the parameters are returned unchanged.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Tools;
using belnetor.Waage.Core;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.Waage.RealTimeData.Makros
{
    public class WaageConnectionValidate : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "WaageConnectionValidate";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Without the id no scale can be resolved, so the macro is cancelled through the
                // catch block.
                if (!parameters.Any(p => p.Name == "_WaageId"))
                    throw new ArgumentNullException("_WaageId");

                // The factory needs the raw IDbConnection, so it is read from the client
                // connection's "RealConnection" property.
                var dbConn = (IDbConnection)ReflectionHelper.GetPropertyValue(Mandant.MainDevice.ConnectionAdoNet, "RealConnection");
                
                var waage = WaageProviderFactory.GetWaage(Mandant.Benutzer.Name, dbConn, Mandant.Id, ConversionHelper.ToInt32(parameters.TryGetItem("_WaageId").Value));

                var response = waage.WiegenInBewegung();

                // A null response gives a null message in the exception, and any message type
                // other than OK is treated as a failed connection.
                if (response == null || response.MessageType != WaageResultMessageType.OK)
                    throw new OfficeLineException(25020, response?.Message);

                return parameters;
            }
            catch (Exception ex)
            {
                // Any failure, including a missing id or a factory error, ends up here as a cancel
                // with the exception text.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
            // nothing to do
        }
    }
}
