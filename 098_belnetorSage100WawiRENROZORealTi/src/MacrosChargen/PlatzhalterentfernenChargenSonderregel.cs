/*
 * Macro step that removes a trailing "{...}" placeholder from the "Sonderregel" parameter and
 * writes the result back under the same name. Any exception is logged through TraceLog and cancels
 * the macro, with the exception message as the reason.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Wawi.RENROZO.RealTimeData.Helper;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosChargen
{
    public class PlatzhalterentfernenChargenSonderregel : MacroProcessBase
    {
        protected override string Name
        {
            get { return "PlatzhalterentfernenChargenSonderregel"; }
        }

        #region prozessmethoden

        protected override NamedParameters Execute(NamedParameters parameters, 
        ref bool cancel, ref string cancelMessage)
        {
            try
            {
                string literal = ConversionHelper.ToString(parameters.TryGetItem("Sonderregel").Value);
                string text = "{";
                string text2 = "}";

                //Platzhalter entfernen
                int num = literal.LastIndexOf(text);
                while (num != -1)
                {
                    int num2 = literal.IndexOf(text2, num);
                    if (((num2 != -1) && ((num2 + text2.Length) == literal.Length)))
                    {
                        literal = literal.Remove(num, num2 - num + text2.Length);
                        break;
                    }
                    else
                    {
                        // A brace at index 0 ends the search, because there is nothing earlier to
                        // look at.
                        num = num > 0 ? literal.LastIndexOf(text, num - 1) : -1;
                    }
                }
                parameters.SetParameter("Sonderregel", literal);

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                cancelMessage = ex.Message;
                cancel = true;
            }

            return parameters;
        }

        protected override void Prepare()
        {}
        #endregion
    }
}
