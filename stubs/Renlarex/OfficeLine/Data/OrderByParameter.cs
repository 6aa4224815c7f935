// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.OrderByParameter: one sort column of a QueryParameterList.
namespace Renlarex.OfficeLine.Data
{
    public class OrderByParameter
    {
        public string FieldName { get; set; }
        public OrderByParameterType OrderByType { get; set; }
    }
}
