/*
 * Turns a tare weight or a reference count into the command text stored in
 * "_WiegeParameterCustomize". "_WiegeParameterCustomize" must be present, along with at least one
 * of "_Taragewicht" or "_Referenzanzahl". A tare weight is turned into a whole number with no
 * decimal point, and its decimal-place count goes into "_WiegeCommandSuffix". Any exception sets
 * cancel with its message and returns the parameters as they are.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Waage.RealTimeData.Makros
{
    public class ConvertParameterToCustomize : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "ConvertParameterToCustomize";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // The target parameter must already exist, because its value is replaced at the
                // end.
                if (!parameters.Any(p => p.Name == "_WiegeParameterCustomize"))
                    throw new ArgumentNullException("_WiegeParameterCustomize");

                // Only one of the two inputs is required, and only when both are missing is the
                // macro cancelled.
                if (!parameters.Any(p => p.Name == "_Taragewicht") &&
                    !parameters.Any(p => p.Name == "_Referenzanzahl"))
                    throw new ArgumentNullException("_Taragewicht, _Referenzanzahl", "Einer der Parameter nicht angegeben.");

                decimal decTaragewicht = 0;
                var strTarageCommand = "";

                if (parameters.Any(p => p.Name == "_Taragewicht"))
                {
                    // The third byte of the flags word from decimal.GetBits holds the decimal's
                    // scale on little-endian platforms. The scale follows the parsed value, so
                    // "1.230" gives scale 3 and ends up as 1230.
                    decTaragewicht = ConversionHelper.ToDecimal(parameters.TryGetItem("_Taragewicht").Value, true);

                    // 0.123 -> 123
                    // 1.23 -> 123 
                    // 0 -> 0
                    byte commandSuffix = BitConverter.GetBytes(decimal.GetBits(decTaragewicht)[3])[2];
                    // The value is multiplied by ten to the power of its scale, which removes the
                    // decimal point. For example, 1.23 with scale 2 gives 1.23 × 100 = 123.
                    strTarageCommand = ConversionHelper.ToString(ConversionHelper.ToInt32(decTaragewicht * ConversionHelper.ToDecimal(Math.Pow(10, commandSuffix))));
                    // The scale is stored separately so the count of decimal places is kept next
                    // to the digits.
                    parameters.SetParameter("_WiegeCommandSuffix", ConversionHelper.ToString(commandSuffix));
                }

                if (parameters.Any(p => p.Name == "_Referenzanzahl"))
                {
                    // If both inputs are given, the reference count replaces the tare command, but
                    // "_WiegeCommandSuffix" keeps the tare's scale.
                    strTarageCommand = ConversionHelper.ToString(ConversionHelper.ToInt32(parameters.TryGetItem("_Referenzanzahl").Value));
                }

                parameters.SetParameter("_WiegeParameterCustomize", strTarageCommand);

                return parameters;
            }
            catch (Exception ex)
            {
                // Errors are not thrown further and are reported only through cancel and
                // cancelMessage.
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
