// Stand-in for the Renlarex host: the WHERE clause of an entity list query (Renlarex.OfficeLine.Data.Entities.QueryParameterList).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities
{
    public class QueryParameterList
    {
        public List<(string Column, object Value, ClauseParameterComparisonType Comparison)> Clauses { get; } = new List<(string, object, ClauseParameterComparisonType)>();

        public void AddClauseParameter(string column, object value, ClauseParameterComparisonType comparison) => Clauses.Add((column, value, comparison));
    }
}
