// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.QueryParameterList: the WHERE clause of an entity fetch
// as column = value pairs (ANDed).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data
{
    public class QueryParameterList : List<KeyValuePair<string, object>>
    {
        public void AddClauseParameter(string column, object value) => Add(new KeyValuePair<string, object>(column, value));

        private readonly List<ClauseParameterComparisonType> _comparisons = new List<ClauseParameterComparisonType>();

        /// <summary>The comparison of clause <paramref name="index"/> (= unless given).</summary>
        public ClauseParameterComparisonType Comparison(int index) => index < _comparisons.Count ? _comparisons[index] : ClauseParameterComparisonType.Equals;

        public void AddClauseParameter(string column, object value, ClauseParameterComparisonType comparison)
        {
            while (_comparisons.Count < Count) _comparisons.Add(ClauseParameterComparisonType.Equals);
            _comparisons.Add(comparison);
            AddClauseParameter(column, value);
        }

        public void AddClauseParameter(ClauseParameter clause) => AddClauseParameter(clause.FieldName, clause.Value, clause.ComparisonType);

        internal static string Operator(ClauseParameterComparisonType c) =>
            c == ClauseParameterComparisonType.NotEquals ? "<>" : c == ClauseParameterComparisonType.GreaterThan ? ">" : c == ClauseParameterComparisonType.LessThan ? "<" : c == ClauseParameterComparisonType.LesserOrEqualTo ? "<=" : c == ClauseParameterComparisonType.GreaterOrEqualTo ? ">=" : "=";

        /// <summary>"col1 = @p0 AND col2 = @p1 …", with the values appended to <paramref name="cmd"/>.</summary>
        internal string ToWhere(IGenericCommand cmd, string tableAlias)
        {
            var parts = new List<string>();
            for (int i = 0; i < Count; i++)
            {
                parts.Add(tableAlias + "." + this[i].Key + " " + Operator(Comparison(i)) + " @p" + i);
                cmd.AppendInParameter("p" + i, this[i].Value?.GetType(), this[i].Value);
            }
            return parts.Count == 0 ? "1 = 1" : string.Join(" AND ", parts);
        }
    }
}
