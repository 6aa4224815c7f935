// Stand-in for the Renlarex host: the answer of a data class (search class) check (Renlarex.Shared.RealTimeData.Common).
namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataClassExecuteOut
    {
        public string ReturnValue { get; set; }
        public string ReturnValue2 { get; set; }
        public string Matchcode { get; set; }
        public string ErrorMessage { get; set; }
    }
}
