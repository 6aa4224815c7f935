// Stand-in for the Renlarex host: the client's macro provider (Renlarex.OfficeLine.ControlCenter.Host.MacroHost.MacroProvider).
// OpenReport hands the report to the report engine stand-in, which writes what it would show or print to the print
// folder (ReportViewerViewModel), then tells the sender that the command finished or failed.
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.ClientActions;
using Renlarex.Shared.ControlCenter.Controller.PartControls;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.ReportViewerControl;

namespace Renlarex.OfficeLine.ControlCenter.Host.MacroHost
{
    public class MacroProvider
    {
        private readonly MandantBase _mandant;

        public MacroProvider(MandantBase mandant, ApplicationContext context, IClientActions clientActions)
        {
            _mandant = mandant;
        }

        public void OpenReport(OpenReportArguments args)
        {
            var viewer = new ReportViewerViewModel();
            Exception error = null;
            viewer.OnError += (s, e) => error = e.Value;
            var man = _mandant as Mandant;
            viewer.PrintReport(man == null ? string.Empty : man.DatasetName, man?.Benutzer.Name, (string)null, "Abf", args.ReportName,
                               args.Parameters ?? new NamedParameters(), null);
            if (error == null && viewer.Printed) args.Sender?.MacroCommandFinished();
            else args.Sender?.RunMacroCommandFailed(new RunCommandFailedEventArgs(error ?? new InvalidOperationException("Bericht " + args.ReportName + " nicht geöffnet.")));
        }
    }
}
