// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.RealTimeData.ReportFollowUpProcessBase: the base of a
// report follow-up process (the report engine runs Execute after a print).
using System.Collections.Generic;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;

namespace Renlarex.OfficeLine.Shared.RealTimeData
{
    public abstract class ReportFollowUpProcessBase : IReportFollowUpProcess
    {
        public abstract bool Execute(ApplicationContext context, Dictionary<string, object> variables, ReportParameters reportParameters, NamedParameters namedParameters);
    }
}
