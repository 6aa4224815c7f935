// Stand-in for the Renlarex host: which grid cell the client focuses after an answer (Renlarex.Shared.RealTimeData.Common).
namespace Renlarex.Shared.RealTimeData.Common
{
    public class SetFocusedCellParam
    {
        public string FocusedFieldname { get; set; }
        public System.Guid FocusedUUID { get; set; }
        public string FocusedColumnname { get; set; }
    }
}
