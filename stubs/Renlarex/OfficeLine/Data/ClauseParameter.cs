// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.ClauseParameter: one clause (column, comparison, value)
// of a QueryParameterList.
namespace Renlarex.OfficeLine.Data
{
    public class ClauseParameter
    {
        public string FieldName { get; set; }
        public ClauseParameterComparisonType ComparisonType { get; set; }
        public object Value { get; set; }
        /// <summary>The upper bound of a Between clause.</summary>
        public object Value2 { get; set; }

        public ClauseParameter() { }
        public ClauseParameter(string fieldName, object value) { FieldName = fieldName; Value = value; }
        // the forms of the labels' RealTimeData (063): a comparison, a range (Between)
        public ClauseParameter(string fieldName, object value, ClauseParameterComparisonType comparisonType) : this(fieldName, value) { ComparisonType = comparisonType; }
        public ClauseParameter(string fieldName, object value, object value2, ClauseParameterComparisonType comparisonType) : this(fieldName, value, comparisonType) { Value2 = value2; }
    }
}
