// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.ClauseParameter: one clause (column, comparison, value)
// of a QueryParameterList.
namespace Renlarex.OfficeLine.Data
{
    public class ClauseParameter
    {
        public string FieldName { get; set; }
        public ClauseParameterComparisonType ComparisonType { get; set; }
        public object Value { get; set; }

        public ClauseParameter() { }
        public ClauseParameter(string fieldName, object value) { FieldName = fieldName; Value = value; }
    }
}
