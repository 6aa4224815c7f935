// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.Position: the entry kinds of a document position
// (BelegPosition.Erfassungsart). ErfDecimalOnly_1 (a position entered as a decimal quantity only) is no document kind.
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public static class Position
    {
        public const Erfassungsart ErfDecimalOnly_1 = (Erfassungsart)1;
    }
}
