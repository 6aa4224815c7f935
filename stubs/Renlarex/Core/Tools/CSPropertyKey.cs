// Stand-in for the Renlarex host enum Renlarex.Core.Tools.CSPropertyKey: the key of a company property, which callers
// give by number (151: CType(&HEE9CF3A, CSPropertyKey)) and PropertyManager.GetValue reads.
namespace Renlarex.Core.Tools
{
    public enum CSPropertyKey
    {
    }
}
