// Stand-in for the Renlarex host: the conjunction of metadata filter conditions (Renlarex.Shared.RealTimeData.Common.Expressions).
using System.Collections.Generic;
using System.Linq;

namespace Renlarex.Shared.RealTimeData.Common.Expressions
{
    public class LogicalAndExpression
    {
        public LogicalAndExpression(IEnumerable<EqualsExpression> operands) { Operands = operands.ToList(); }
        public List<EqualsExpression> Operands { get; }
        public bool IsTrue => Operands.All(o => o.IsTrue);
    }
}
