/*
 * Looks up a client-level property by its numeric key and writes the found value into the caller's
 * "_Wert" parameter. Both "_Eigenschaft" and "_Wert" must be declared, and a zero key is refused.
 * Every failure is reported through cancel and cancelMessage rather than thrown to the caller.
 */
using System;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    public class DispoGetMandantProperty : Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase
    {
        /// <summary>
        /// Reports the macro's own name.
        /// </summary>
        protected override string Name => "DispoGetMandantProperty";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                if (!parameters.Any(p => p.Name == "_Eigenschaft")) throw new ArgumentNullException($"Paramenter '_Eigenschaft' nicht deklariert.");
                if (!parameters.Any(p => p.Name == "_Wert")) throw new ArgumentNullException($"Paramenter '_Wert' nicht deklariert.");

                var property = ConversionHelper.ToInt32(parameters.TryGetItem("_Eigenschaft")?.Value);
                var value = ConversionHelper.ToString(parameters.TryGetItem("_Wert")?.Value);

                // A key of 0 is refused, so only nonzero property keys reach the lookup below.
                if (property == 0) throw new ArgumentNullException($"Paramenter '_Eigenschaft' nicht initialisiert.");

                // Reads the client's property items and takes the first whose Eigenschaft equals
                // the requested key.
                value = ManPropDisposition.GetMandantenPropertyItems(Mandant).FirstOrDefault(p => p.Eigenschaft == property).WertValue;
                parameters.TryGetItem("_Wert").Value = value;

                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (System.Exception ex)
            {
                // Every exception, including the declaration checks above, ends here, and its text
                // becomes the cancel message.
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
