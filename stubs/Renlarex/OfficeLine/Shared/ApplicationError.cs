// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Shared.ApplicationError: numbers of the host's application
// errors, as handlers append or raise them.
namespace Renlarex.OfficeLine.Shared
{
    public enum ApplicationError
    {
        /// <summary>The posting period is locked.</summary>
        ErrPeriodeGesperrt = 25110
    }
}
