// Stand-in for the Renlarex host: the batch entries of a bin posting (Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragTransferCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class ChargenEintragTransferCollection : List<ChargenEintragTransfer>
    {
    }
}
