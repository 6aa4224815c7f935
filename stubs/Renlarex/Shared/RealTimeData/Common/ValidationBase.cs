// Stand-in for the Renlarex host: base of a validation (Renlarex.Shared.RealTimeData.Common): collects its errors.
using Renlarex.OfficeLine.Shared;

namespace Renlarex.Shared.RealTimeData.Common
{
    public abstract class ValidationBase
    {
        protected ValidationBase(ValidationRule rule) { Rule = rule; }

        public ValidationRule Rule { get; }
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();

        protected void AddError(string message) => Errors.AppendError(0, message);
    }
}
