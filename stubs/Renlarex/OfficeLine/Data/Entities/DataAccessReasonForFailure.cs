// Stand-in for the Renlarex host: why a save failed (Renlarex.OfficeLine.Data.Entities.DataAccessReasonForFailure).
namespace Renlarex.OfficeLine.Data.Entities
{
    public enum DataAccessReasonForFailure
    {
        None = 0,
        Unexpected = 1
    }
}
