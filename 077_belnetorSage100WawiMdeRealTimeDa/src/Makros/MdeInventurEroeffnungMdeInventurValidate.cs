/*
 * Macro that reads the company property with key 250200468, converts it to Int32 and stores it as
 * _MdeInvZulaessigManProp. An exception during the read or the conversion cancels the macro with
 * its message.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeInventurEroeffnungMdeInventurValidate : MacroProcessBase
    {
        protected override string Name => "MdeInventurEroeffnungMdeInventurValidate";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // The value is written into the same parameter collection that is returned, so
                // later steps read it from there.
                parameters.SetParameter("_MdeInvZulaessigManProp"
                    , Mandant.PropertyManager.GetValue(250200468).ToInt32());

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
    }
}
