/*
 * Checks the records named by $Me($IndexSelected).RecordKey with
 * FehlbestandHelper.FehlbestandValidate, after converting the app designer keys to MdeBelegKey
 * values. A failed check is reported through output parameters rather than through cancel.
 */
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.RealTimeData.Makros
{
	public class MdeBelegFehlbestandValidate
		: MacroProcessBase
	{
		protected override string Name
		{
			get { return "MdeBelegFehlbestandValidate"; }
		}

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "$Me($IndexSelected).RecordKey"))
                    throw new ArgumentNullException("$Me($IndexSelected).RecordKey");

                var recordKeyParam = parameters.TryGetItem("$Me($IndexSelected).RecordKey");

                List<MdeBelegAppDesignerKey> appKeys = AppDesignerHelper.GetMdeBelegKeys(recordKeyParam);

                List<MdeBelegKey> keys = AppDesignerHelper.ToMdeBelegKeys(appKeys);


                // SCAL-1924   Focusänderung LVW nach Fehlbestand Validierung unterdrücken.
                if (! FehlbestandHelper.FehlbestandValidate(base.Mandant, keys))
                {
                    parameters.SetParameter("_ValidLagerbestand", 0);

                    // The cast assumes the Mandant is a MandantBase. If it is not, the
                    // InvalidCastException is caught below and becomes a cancel.
                    parameters.SetParameter("_ConnId", ((MandantBase)base.Mandant).MultiUserServiceMain.ConnectionId);
                }
               
                return parameters;
            }
            catch (Exception ex)
            {
                // Any exception ends here, including the ArgumentNullException for a missing key
                // parameter. The parameters are returned as they stood when it was thrown.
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
