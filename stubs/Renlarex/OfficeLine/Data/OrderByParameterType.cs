// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Data.OrderByParameterType: the direction of a sort column.
namespace Renlarex.OfficeLine.Data
{
    public enum OrderByParameterType { Ascending = 0, Descending = 1 }
}
