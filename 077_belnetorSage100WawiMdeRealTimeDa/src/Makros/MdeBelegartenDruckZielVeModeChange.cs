/*
 * Macro that writes one pallet-label print-target mode to every MDE document type selected in
 * _pKennzeichen. Both parameters are required. Each selected value is unquoted, loaded from
 * abaMdeBelegarten, given the mode from _pDruckZielPalettenetikettModus, and updated through the
 * main device's connection and transaction. Any failure sets cancel together with the exception
 * message, and the parameters are returned unchanged either way.
 */
namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    using System;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Integration.Logging;
    using belnetor.Mde;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.OfficeLine.Shared;
    using Renlarex.Core.Tools;
    using System.Linq;

    public class MdeBelegartenDruckZielVeModeChange : MacroProcessBase
    {
        protected override string Name => "MdeBelegartenDruckZielVeModeChange";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "_pKennzeichen"))
                    throw new ArgumentNullException("_pKennzeichen");

                var kennzeichen = parameters.TryGetItem("_pKennzeichen");

                if (!parameters.Any(p => p.Name == "_pDruckZielPalettenetikettModus"))
                    throw new ArgumentNullException("_pDruckZielPalettenetikettModus");

                // The mode is read once and applied to every selected type.
                var parameterDruckZielVeModus = ConversionHelper.ToInt16(parameters.TryGetItem("_pDruckZielPalettenetikettModus").Value);

                kennzeichen.ValueList.ForEach(v =>
                {
                    // An unknown type throws, which stops the loop; types updated before it are
                    // not reverted by this code.
                    var belegart = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), v.Value.FormatUnQuoted(), false, "abaMdeBelegarten")
                    ?? throw new OfficeLineException("MDE-Belegart ist nicht gesetzt.");
                    belegart.DruckZielPalettenetikettModus = parameterDruckZielVeModus;
                    MdeBelegartData.UpdateDruckZielPalettenetikettModus(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), belegart);
                });
                return parameters;
            }
            catch (Exception ex)
            {
                // Errors are not rethrown, so the host sees them only through cancel and
                // cancelMessage.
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
