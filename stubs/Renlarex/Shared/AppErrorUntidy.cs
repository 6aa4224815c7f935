// Stand-in for the Renlarex host: one message of an ApplicationStateInfo as a RealTimeData container child carries it
// (Renlarex.OfficeLine.Shared).
namespace Renlarex.OfficeLine.Shared
{
    public class AppErrorUntidy
    {
        public AppErrorUntidy() { }

        public AppErrorUntidy(ApplicationStateInfoItem item)
        {
            Number = item.Number;
            Description = item.Description;
            Detail = item.Detail;
            Source = item.Source;
            Severity = item.Severity;
        }

        public int Number { get; set; }
        public string Description { get; set; }
        public string Detail { get; set; }
        public string Source { get; set; }
        public ApplicationStateSeverity Severity { get; set; }
    }
}
