// Stand-in for the Renlarex host type Renlarex.Shared.RealTimeData.Core.ReportParameters: the parameters of a report
// print (name/value pairs) that the report engine hands to a follow-up process.
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Core
{
    public class ReportParameters : Dictionary<string, object>
    {
    }
}
