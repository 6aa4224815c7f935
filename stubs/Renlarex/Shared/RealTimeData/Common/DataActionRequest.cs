// Stand-in for the Renlarex host: a request to a data service (Renlarex.Shared.RealTimeData.Common): the record key,
// the named parameters and, in the generic form, the data sent.
namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataActionRequest
    {
        public string Key { get; set; }
        public NamedParameters NamedParameters { get; set; } = new NamedParameters();
        /// <summary>The version stamp of the record as the client read it.</summary>
        public string VersionStamp { get; set; }
        /// <summary>The client confirmed the warnings: they no longer stop the action (097).</summary>
        public bool IgnoreWarnings { get; set; }
    }

    public class DataActionRequest<T> : DataActionRequest
    {
        public T Data { get; set; }
    }
}
