/*
 * Sync position: timestamp Bookmark, overwrite counter DbOverwriteBookmark, LastSync stamp.
 */
namespace belnetor.Extensions.DataSync
{
    public class SyncBookmark
    {
        public int AppId { get; set; }

        public long Bookmark { get; set; }
        public int DbOverwriteBookmark { get; set; }
        public long LastSync { get; set; }
    }
}
