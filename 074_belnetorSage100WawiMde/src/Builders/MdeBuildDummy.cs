/*
 * Derives from MdeBuildBase without adding or overriding anything, so all behaviour is inherited.
 */
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Wawi.Mde.Builders.Inventur;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public class MdeBuildDummy : MdeBuildBase
    {
    }
}
