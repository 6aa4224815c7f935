// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Pps.Fertigungsauftrag.FaUpdateartFromVKBeleg: what
// Tools.FaUpdateFromVKBeleg carries from a sales position to its production orders.
namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public enum FaUpdateartFromVKBeleg
    {
        FertigungsterminAuftraggeber = 1
    }
}
