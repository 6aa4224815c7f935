// Stand-in for the Renlarex host: the representation information of a RealTimeData container (Renlarex.Shared.SData.Syndication):
// hidden, disabled and read-only fields and tags, each a comma-separated list.
namespace Renlarex.Shared.SData.Syndication
{
    public class RepresentationInformation
    {
        public string HiddenFields { get; set; }
        public string DisabledFields { get; set; }
        public string ReadOnlyFields { get; set; }
        public string Tags { get; set; }
    }
}
