// Stand-in for the Renlarex host: a package part with its detail parts (Renlarex.Shared.RealTimeData.Core).
using System.Collections.Generic;

namespace Renlarex.Shared.RealTimeData.Core
{
    public class MasterDetailPart : Part
    {
        public List<Part> DetailParts { get; } = new List<Part>();
    }
}
