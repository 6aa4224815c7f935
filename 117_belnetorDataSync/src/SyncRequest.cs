/*
 * Describes one client sync request: app name and version, client database engine, last bookmark,
 * online mode and Mandant.
 */
namespace belnetor.Data.Sync
{
    public record SyncRequest {
        public string AppName { get; set; } = "";
        public string AppVersion { get; set; } = "";
        public DatabaseEngine DatabaseEngine { get; set; }
        public long Bookmark { get; set; }
        public bool OnlineMode { get; set; }
        public short Mandant { get; set; }
    }
}
