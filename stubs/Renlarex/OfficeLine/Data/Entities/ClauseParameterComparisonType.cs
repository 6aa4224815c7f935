// Stand-in for the Renlarex host: comparison of a query clause parameter (Renlarex.OfficeLine.Data.Entities.ClauseParameterComparisonType).
namespace Renlarex.OfficeLine.Data.Entities
{
    public enum ClauseParameterComparisonType { Equals = 0, NotEquals = 1, GreaterThan = 2, LessThan = 3 }
}
