// Stand-in for the Renlarex host: the client of the application server's correspondence/report service
// (Renlarex.OfficeLine.Shared.RealTimeData.Client.CorrespondenceClient). The stand-in report engine keeps no report
// layouts, so no report has texts to translate.
using System.Collections.Generic;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Shared.RealTimeData.Client
{
    public class CorrespondenceClient
    {
        /// <summary>The translatable texts of the report's layout (none: the stand-in holds no layouts).</summary>
        public List<string> GetCorrespondenceTextToTranslate(ParameterBag applicationInfo, string reportName) => new List<string>();
    }
}
