// Stand-in for the Renlarex host: the arguments of opening a report on the client: report name, parameters and
// whether the selection dialog is skipped (Renlarex.Shared.ControlCenter.Controller.PartControls.OpenReportArguments).
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.Shared.ControlCenter.Controller.PartControls
{
    public class OpenReportArguments
    {
        public OpenReportArguments(IOpenPartSender sender, string reportName)
        {
            Sender = sender;
            ReportName = reportName;
        }

        public IOpenPartSender Sender { get; }
        public string ReportName { get; }
        public bool SuppressSelectionDialog { get; set; }
        public NamedParameters Parameters { get; set; }
    }
}
