// Stand-in for the Renlarex host: comparison of a query clause parameter (Renlarex.OfficeLine.Data.ClauseParameterComparisonType).
namespace Renlarex.OfficeLine.Data
{
    public enum ClauseParameterComparisonType { Equals = 0, Equal = Equals, NotEquals = 1, NotEqual = NotEquals, GreaterThan = 2, LessThan = 3, LesserOrEqualTo = 4, GreaterOrEqualTo = 5, Between = 6 }
}
