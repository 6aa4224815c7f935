// Stand-in for the Renlarex host: the input of a data class (search class) check (Renlarex.Shared.RealTimeData.Common).
namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataClassExecuteIn
    {
        public int CurrentNumber { get; set; }
        public string InputValue1 { get; set; }
        public string InputValue2 { get; set; }
        public Enumerations.FieldUsage Usage { get; set; }
    }
}
