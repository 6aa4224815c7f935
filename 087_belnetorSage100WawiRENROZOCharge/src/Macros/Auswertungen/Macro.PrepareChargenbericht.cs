/*
 * Declares the macro PrepareChargenBericht with an empty Prepare step and no Execute override, so
 * execution falls to the behaviour of MacroProcessBase.
 */
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Reports.Types.Rechnung;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System.Data.Common;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Auswertungen
{
    public class PrepareChargenBericht : MacroProcessBase
    {
        protected override string Name => "PrepareChargenBericht";

        /// <summary>
        /// Empty, so no setup runs before execution.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
