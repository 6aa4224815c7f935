/*
 * Runs the Freigabe check for each selected record key and cancels the macro when any check fails.
 * The key list comes from "$Me($IndexSelected).RecordKey" or, when that is absent, from
 * "_RecordKey". Each value is unquoted, split on ':' and passed to FreigabeHelper.ValidateFreigabe
 * together with the optional _FreigabeProcessAfterSave flag. A failed check sets cancel without a
 * message, while an exception sets it with the exception text.
 */
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.Extensions;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    /// <summary>
    /// gets record from gridview
    /// </summary>
    public class MdeBelegfreigabeValidate : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MdeBelegfreigabeValidate"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;
                NamedParameter selectedIndex = null;

                // get items
                if (!parameters.Any(p => p.Name == "$Me($IndexSelected).RecordKey"))
                {
                    if (!parameters.Any(p => p.Name == "_RecordKey"))
                        throw new ArgumentNullException("RecordKey");
                    // The selection parameter wins when both are present; this fallback is read
                    // only when it is absent.
                    selectedIndex = parameters.TryGetItem("_RecordKey");
                }
                else
                    selectedIndex = parameters.TryGetItem("$Me($IndexSelected).RecordKey");

                // convert to BelegKey
                // -> generate MdeBelKeys from selection
                var erfassungsart = (short)0;
                var validate = true;
                // False when the parameter is missing; the && keeps TryGetItem from being called
                // in that case.
                var freigabeProcessAfterSave = parameters.Any(p => p.Name == "_FreigabeProcessAfterSave") && ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_FreigabeProcessAfterSave").Value.ToBoolean();
                // If selectedIndex is null the loop is skipped and validate stays true, as it also
                // does for an empty ValueList, so nothing is cancelled.
                selectedIndex?.ValueList.ForEach(v =>
                {
                    // Field 2 is passed as the reference, field 3 becomes the Erfassungsart and
                    // optional field 5 the Postensatz reference, e.g. "a:b:R1:4000:c:P7" gives
                    // "R1", 4000 and "P7". Fewer than four fields throws and cancels through the
                    // catch block.
                    var recordKey = v.Value.FormatUnQuoted().Split(':');
                    erfassungsart = recordKey[3].ToInt16();
                    var referenzPostensatz = recordKey.Length > 5 ? recordKey[5].ToString() : "";
                    // Once validate is false, && skips ValidateFreigabe for all remaining keys.
                    validate = validate && FreigabeHelper.ValidateFreigabe(Mandant, FreigabeHelper.GetReferenzTyp(erfassungsart), recordKey[2].ToString(), referenzPostensatz, freigabeProcessAfterSave);
                });

                // A failed check cancels without setting cancelMessage.
                cancel = !validate;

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
        /// Nothing to prepare; all work happens in Execute.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
