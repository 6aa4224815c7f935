/*
 * Builds a German hint text about selected, needed and open quantities and writes it into the
 * _MyHinweis parameter. Execute requires _Menge, _SumMengeReserviert, _MengeOffen, _MengeNks and
 * _MyHinweis to be present. It formats the first three as numbers with _MengeNks decimal places in
 * the current UI culture and appends the optional _MengeOffenVorPos. The modified input set is
 * returned, and any exception cancels the macro with its message.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Reservierungen.RealTimeData.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace belnetor.Sage100.Reservierungen.RealTimeData.Macros
{
    class MacroReservierungenInfoCalculatePPS : MacroProcessBase
    {
        /// <summary>
        /// The name is a fixed literal instead of the type name, and it is the same literal that
        /// MacroReservierungenInfoCalculateVK returns.
        /// </summary>
        protected override string Name { get { return "MacroReservierungenInfoCalculate"; } }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // These checks test presence by name only; a parameter that is present with an
                // empty value passes here and is left to ConversionHelper below.
                if (!parameters.Any(p => p.Name == "_Menge"))
                    throw new ArgumentException("_Menge");

                if (!parameters.Any(p => p.Name == "_SumMengeReserviert"))
                    throw new ArgumentException("_SumMengeReserviert");

                if (!parameters.Any(p => p.Name == "_MengeOffen"))
                    throw new ArgumentException("_MengeOffen");

                if (!parameters.Any(p => p.Name == "_MengeNks"))
                    throw new ArgumentException("_MengeNks");

                if (!parameters.Any(p => p.Name == "_MyHinweis"))
                    throw new ArgumentException("_MyHinweis");
                
                // nks builds the standard numeric format string: 2 gives "N2", so 1234.5 appears
                // as 1.234,50 under a German UI culture or 1,234.50 under en-US.
                var nks = ConversionHelper.ToInt16(parameters.TryGetItem("_MengeNks").Value);
                var menge = ConversionHelper.ToDecimal(parameters.TryGetItem("_Menge").Value, true).ToString(
                    string.Format("N{0}", nks),
                    System.Globalization.CultureInfo.CurrentUICulture);
                var summeReserviert = ConversionHelper.ToDecimal(parameters.TryGetItem("_SumMengeReserviert").Value, true).ToString(
                    string.Format("N{0}", nks),
                    System.Globalization.CultureInfo.CurrentUICulture);
                var offen = ConversionHelper.ToDecimal(parameters.TryGetItem("_MengeOffen").Value, true);
                var offenStr = offen.ToString(
                    string.Format("N{0}", nks),
                    System.Globalization.CultureInfo.CurrentUICulture);
                // _MengeOffenVorPos is optional and defaults to 0; unlike the other quantities, it
                // is inserted with the decimal's default ToString and not with the N format.
                decimal mengeOffenVorPos = 0;

                if (parameters.Any(p => p.Name == "_MengeOffenVorPos"))
                    mengeOffenVorPos = ConversionHelper.ToDecimal(parameters.TryGetItem("_MengeOffenVorPos").Value, true);

                var hinweis = $"Menge ausgewählt: {summeReserviert} / benötigt: {menge} / offen: {offenStr} / offen Fa-Pos: {mengeOffenVorPos}";

                // The hint goes into the existing _MyHinweis parameter object, which is why that
                // parameter must be present above.
                parameters.TryGetItem("_MyHinweis").Value = hinweis;                
                return parameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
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
