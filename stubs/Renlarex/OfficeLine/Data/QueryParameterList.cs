// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.QueryParameterList: the WHERE clause of an entity fetch
// as column = value pairs (ANDed; Between takes its upper bound from Value2), and its sort columns.
using System;
using System.Collections.Generic;
using System.Linq;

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

        public QueryParameterList AddClauseParameter(ClauseParameter clause)
        {
            if (clause.ComparisonType == ClauseParameterComparisonType.Between) _upperBounds[Count] = clause.Value2;
            AddClauseParameter(clause.FieldName, clause.Value, clause.ComparisonType);
            return this;
        }

        private readonly Dictionary<int, object> _upperBounds = new Dictionary<int, object>();

        private readonly Dictionary<int, ClauseParameter> _clauseObjects = new Dictionary<int, ClauseParameter>();

        /// <summary>The clauses as ClauseParameter objects; a Value2 set on one is the upper bound of its Between (057).</summary>
        public List<ClauseParameter> ClauseParameters => Enumerable.Range(0, Count).Select(i => _clauseObjects.TryGetValue(i, out var c) ? c
            : _clauseObjects[i] = new ClauseParameter(this[i].Key, this[i].Value, _upperBounds.TryGetValue(i, out var u) ? u : null, Comparison(i))).ToList();

        /// <summary>The sort columns, in the order added.</summary>
        public List<OrderByParameter> OrderByParameters { get; } = new List<OrderByParameter>();

        public QueryParameterList AddOrderByParameter(OrderByParameter orderBy)
        {
            OrderByParameters.Add(orderBy);
            return this;
        }

        /// <summary>"a, b DESC" of the sort columns (prefixed with the alias), or null when there are none.</summary>
        internal string ToOrderBy(string tableAlias) => OrderByParameters.Count == 0 ? null
            : string.Join(", ", OrderByParameters.Select(o => tableAlias + o.FieldName + (o.OrderByType == OrderByParameterType.Descending ? " DESC" : "")));

        /// <summary>The clauses as SQL (columns prefixed with the alias), each value handed to addParameter(name, value).</summary>
        internal string ToWhere(Action<string, object> addParameter, string tableAlias)
        {
            var parts = new List<string>();
            for (int i = 0; i < Count; i++)
            {
                addParameter("p" + i, this[i].Value);
                if (Comparison(i) == ClauseParameterComparisonType.Between)
                {
                    addParameter("p" + i + "b", _clauseObjects.TryGetValue(i, out var clause) ? clause.Value2 : _upperBounds.TryGetValue(i, out var upper) ? upper : null);
                    parts.Add(tableAlias + this[i].Key + " BETWEEN @p" + i + " AND @p" + i + "b");
                }
                else parts.Add(tableAlias + this[i].Key + " " + Operator(Comparison(i)) + " @p" + i);
            }
            return parts.Count == 0 ? "1 = 1" : string.Join(" AND ", parts);
        }

        internal static string Operator(ClauseParameterComparisonType c) =>
            c == ClauseParameterComparisonType.NotEquals ? "<>" : c == ClauseParameterComparisonType.GreaterThan ? ">" : c == ClauseParameterComparisonType.LessThan ? "<" : c == ClauseParameterComparisonType.LesserOrEqualTo ? "<=" : c == ClauseParameterComparisonType.GreaterOrEqualTo ? ">=" : "=";

        /// <summary>"col1 = @p0 AND col2 = @p1 …", with the values appended to <paramref name="cmd"/>.</summary>
        internal string ToWhere(IGenericCommand cmd, string tableAlias) =>
            ToWhere((name, value) => cmd.AppendInParameter(name, value?.GetType(), value), tableAlias + ".");
    }
}
