// Stand-in for the Renlarex host interface Renlarex.Shared.RealTimeData.Core.IReportFollowUpProcess: a process the
// report engine runs after a print, with the print's variables and report parameters.
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Core
{
    public interface IReportFollowUpProcess
    {
        bool Execute(Renlarex.Shared.RealTimeData.Common.ApplicationContext context, Dictionary<string, object> variables,
            ReportParameters reportParameters, Renlarex.Shared.RealTimeData.Common.NamedParameters namedParameters);
    }
}
