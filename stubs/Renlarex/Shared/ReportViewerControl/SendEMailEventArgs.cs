// Stand-in for the Renlarex host: the "send as e-mail" request of the report viewer.
namespace Renlarex.Shared.ReportViewerControl
{
    public class SendEMailEventArgs : System.EventArgs
    {
        public SendEMailEventArgs(string reportName) { ReportName = reportName; }
        public string ReportName { get; }
    }
}
