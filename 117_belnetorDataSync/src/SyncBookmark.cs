/*
 * Holds one app's sync position: rowversion bookmark, overwrite marker and last sync stamp.
 */
namespace belnetor.Data.Sync
{
    public class SyncBookmark
    {
        public int AppId { get; set; }
        public long Bookmark { get; set; }
        public int DbOverwriteBookmark { get; set; }
        public long LastSync { get; set; }
    }
}
