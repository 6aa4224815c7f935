/*
 * Macro step that reads the capture type and the document marker from the macro parameters and
 * asks ReservierungDataAbf for the matching reservation capture mode. It writes the mode back as a
 * short under _ReservierungErfassungModus. At least one of the two inputs must be non-blank.
 * Errors do not propagate: they are logged and turned into a cancellation with the exception
 * message. The parameter set is returned on every path.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroExtensions;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData.Logic;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Reservierungen.RealTimeData.Macros
{
    /// <summary>
    /// Liefert ReservierungErfassungModus für gegebenenfalls Belegart
    /// </summary>
    public class MacroGetBelegartReservierungErfassungModus : MacroProcessBase
    {
        protected override string Name => GetType().Name;
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("MacroProcess.Execute '" + Name + "'");

            try
            {
                var erfassungsart = parameters.TryGetItem("_Erfassungsart");
                var belegkennzeichnung = parameters.TryGetItem("_BelegKennzeichen");

                // Rejects only when both inputs are missing or blank. One is enough: for example,
                // a blank _Erfassungsart with _BelegKennzeichen set goes on with capture type 0.
                if ((erfassungsart == null || string.IsNullOrWhiteSpace(erfassungsart.Value)) &&
                    (belegkennzeichnung == null || string.IsNullOrWhiteSpace(belegkennzeichnung.Value)))
                {
                    throw new System.ArgumentException("Parameter '_Erfassungsart' und/oder '_BelegKennzeichen' nicht angegeben.");
                }

                // 0 remains the capture type whenever _Erfassungsart is missing or blank.
                Erfassungsart ea = 0;

                // Erstmal Erfassungsart
                if (erfassungsart != null && !string.IsNullOrWhiteSpace(erfassungsart.Value))
                    ea = (Erfassungsart)erfassungsart.GetInt32();

                // If the marker parameter is missing, an empty marker is passed on.
                ReservierungErfassungModus erfassungModus = ReservierungDataAbf.GetErfassungModus(Mandant, ea, belegkennzeichnung != null ? belegkennzeichnung.Value : string.Empty);

                // The enum is stored in its numeric short form, so readers of this parameter must
                // convert it back.
                parameters.SetParameter("_ReservierungErfassungModus", (short)erfassungModus);

                return parameters;
            }
            catch (System.Exception ex)
            {
                TraceLog.LogException(ex);
                // The ref flags report a cancellation with the exception text instead of throwing;
                // the mode parameter is not written on this path.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
            TraceLog.LogVerbose("MacroProcess.Prepare '" + Name + "'");
        }
    }
}
