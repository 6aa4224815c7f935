/*
 * Macro that reads Kennzeichen and A0Konto, asks BelegHelper.BelegartMitFixtermin about them for
 * the current Mandant, and returns a new parameter set that holds only _BelegartMitFixtermin as a
 * Boolean. On any error it sets cancel, puts the exception message in cancelMessage and returns
 * the input parameters.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Macros
{
    #region Using directives

    using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;

    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.Shared.RealTimeData.Common.Enumerations;
    using System;
    using System.Globalization;

    #endregion Using directives

    public class FixterminValidate : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "FixterminValidate";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            cancelMessage = string.Empty;

            try
            {
                // Both parameters are required. A missing one throws an ArgumentException named
                // after it, which the catch turns into a cancel.
                var paramKennzeichen = parameters.TryGetItem("Kennzeichen") ?? throw new ArgumentException("Kennzeichen");
                var paramA0Konto = parameters.TryGetItem("A0Konto") ?? throw new ArgumentException("A0Konto");

                var a0Konto = paramA0Konto.Value.FormatUnQuoted();
                var Kennzeichen = paramKennzeichen.Value.FormatUnQuoted();

                // On success a fresh NamedParameters is returned instead of the input, so the
                // caller receives only this one result value.
                var keyValueList = new NamedParameters();
                // The value is formatted with the invariant culture, so its text does not vary
                // with the thread's culture settings.
                keyValueList.Add(new NamedParameter()
                {
                    Name = "_BelegartMitFixtermin",
                    DataType = DataTypeSimple.Boolean,
                    Value = BelegHelper.BelegartMitFixtermin(this.Mandant, Kennzeichen, a0Konto).ToString((IFormatProvider)CultureInfo.InvariantCulture)
                });

                return keyValueList;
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
