// Stand-in for the Renlarex host type Renlarex.Shared.RealTimeData.Common.Printing.PrintDocument: one document of the print
// dialog's settings (document type and key, report, parameters, e-mail information), as the dialog passes it as JSON.
using Renlarex.Shared.RealTimeData.Common.EMail;

namespace Renlarex.Shared.RealTimeData.Common.Printing
{
    public class PrintDocument
    {
        public string PrintDocumentTypeID { get; set; }
        public int PrintDocumentType { get; set; }
        public int DmsDocumentLinkIntKey1 { get; set; }
        public string ReportName { get; set; }
        public NamedParameters Parameters { get; set; } = new NamedParameters();
        public EMailInformationenDialog EMailInformation { get; set; }
    }
}
