/*
 * Macro that reads one mandant property and returns its value in a chosen type. It takes the
 * property id from the parameter "_ManProp" and a type code from "_ManPropValueType". It reads the
 * value through Mandant.PropertyManager, turns it into a string, converts that string to the
 * chosen type and writes the result back as "_ManPropValue". Any exception cancels the macro and
 * returns the exception message.
 */
using belnetor.Sage100.RealTimeData;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.RealTimeData.Macros
{
    public class GetMandantProperty : MacroProcessBase
    {
        /// <summary>
        /// Parameter keys that callers must use. The leading underscore is part of each key.
        /// </summary>
        private string ManProp { get; } = "_ManProp";
        private string ManPropValue { get; } = "_ManPropValue";
        private string ManPropValueType { get; } = "_ManPropValueType";

        protected override string Name => this.GetType().Name;

        #region Execute
        /// <summary>
        /// Führt die Macro Anwendung aus.
        /// </summary>
        /// <param name="parameters">Die Parameter der Macro-Anwendung.</param>
        /// <returns>Gibt die Parameter der Macro-Anwendung zurück.</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // First throws when "_ManProp" is missing. The catch below turns that into a
                // cancel that carries the exception message.
                var property = ConversionHelper.ToInt32(parameters.First(p => p.KeyValue == ManProp).Value);
                // FirstOrDefault lets the type parameter be left out. In that case a null value
                // goes to the conversion.
                var valueType = ConversionHelper.ToInt16(parameters.FirstOrDefault(p => p.KeyValue == ManPropValueType)?.Value);

                var valString = ConversionHelper.ToString(Mandant.PropertyManager.GetValue(property));

                // Type codes are 1 DateTime, 2 Int32, 3 Int64, 4 Int16, 5 Double and 6 Decimal.
                // Any other code returns the raw string.
                switch (valueType)
                {
                    case 1:
                        parameters.SetParameter(ManPropValue, ConversionHelper.ToDateTime(valString));
                        break;
                    case 2:
                        parameters.SetParameter(ManPropValue, ConversionHelper.ToInt32(valString));
                        break;
                    case 3:
                        // TryParse leaves 0 when parsing fails, so a value such as "abc" is
                        // returned as 0L without cancelling.
                        long.TryParse(valString, out var valInt64);
                        parameters.SetParameter(ManPropValue, valInt64);
                        break;
                    case 4:
                        parameters.SetParameter(ManPropValue, ConversionHelper.ToInt16(valString));
                        break;
                    case 5:
                        parameters.SetParameter(ManPropValue, ConversionHelper.ToDouble(valString));
                        break;
                    case 6:
                        parameters.SetParameter(ManPropValue, ConversionHelper.ToDecimal(valString));
                        break;
                    default:
                        parameters.SetParameter(ManPropValue, valString);
                        break;
                }

                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception e)
            {
                // The parameters are still returned. "_ManPropValue" is not set, because every
                // SetParameter call comes after the steps that can throw.
                cancel = true;
                cancelMessage = e.Message;
                
                return parameters;
            }
        }

        #endregion

        #region Prepare

        protected override void Prepare()
        {
        }

        #endregion

    }
}
