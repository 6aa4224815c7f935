// Stand-in for the Renlarex host: a constant in a metadata filter (Renlarex.Shared.RealTimeData.Common.Expressions).
namespace Renlarex.Shared.RealTimeData.Common.Expressions
{
    public class LiteralExpression
    {
        public LiteralExpression(object value) { Value = value; }
        public object Value { get; }
    }
}
