// Stand-in for the Renlarex host: access to the AppDesigner's screen metadata (Renlarex.Shared.RealTimeData.Core.Provider).
using System.Collections.Generic;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Common.Expressions;

namespace Renlarex.Shared.RealTimeData.Core.Provider
{
    public interface IMetadataProvider
    {
        IEnumerable<Part> GetParts(bool withDetails, PartType partType, LogicalAndExpression filter, Renlarex.Shared.RealTimeData.Common.ApplicationContext context);
        Part GetPart(string fullName, PartType partType, Renlarex.Shared.RealTimeData.Common.ApplicationContext context);
    }
}
