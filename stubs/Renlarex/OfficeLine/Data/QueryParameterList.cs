// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.QueryParameterList: the WHERE clause of an entity fetch
// as column = value pairs (ANDed).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data
{
    public class QueryParameterList : List<KeyValuePair<string, object>>
    {
        public void AddClauseParameter(string column, object value) => Add(new KeyValuePair<string, object>(column, value));

        /// <summary>"col1 = @p0 AND col2 = @p1 …", with the values appended to <paramref name="cmd"/>.</summary>
        internal string ToWhere(IGenericCommand cmd, string tableAlias)
        {
            var parts = new List<string>();
            for (int i = 0; i < Count; i++)
            {
                parts.Add(tableAlias + "." + this[i].Key + " = @p" + i);
                cmd.AppendInParameter("p" + i, this[i].Value?.GetType(), this[i].Value);
            }
            return parts.Count == 0 ? "1 = 1" : string.Join(" AND ", parts);
        }
    }
}
