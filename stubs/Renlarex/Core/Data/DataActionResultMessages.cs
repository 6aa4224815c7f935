// Stand-in for the Renlarex host: the message list of a RealTimeData data action (Renlarex.Core.Data).
using System.Collections.Generic;

namespace Renlarex.Core.Data
{
    public class DataActionResultMessages : List<DataActionResultMessage>
    {
    }
}
