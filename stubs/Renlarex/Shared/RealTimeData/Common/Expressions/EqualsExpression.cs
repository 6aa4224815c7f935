// Stand-in for the Renlarex host: "left = right" in a metadata filter (Renlarex.Shared.RealTimeData.Common.Expressions).
namespace Renlarex.Shared.RealTimeData.Common.Expressions
{
    public class EqualsExpression
    {
        public EqualsExpression(LiteralExpression left, LiteralExpression right) { Left = left; Right = right; }
        public LiteralExpression Left { get; }
        public LiteralExpression Right { get; }
        public bool IsTrue => Equals(Left?.Value, Right?.Value);
    }
}
