/*
 * Row of abaSyncVersionTemplate plus the @@DBTS value read as Bookmark; GetSyncTemplate fills
 * Tables, each with its columns, after the row is read.
 */
using System.Collections.Generic;

namespace belnetor.Extensions.DataSync
{
    public class SyncVersionTemplate
    {
        public int AppId { get; set; }
        public string AppName { get; set; }
        public string AppVersion { get; set; }
        public int DbOverwriteBookmark { get; set; }
        public long Bookmark { get; set; }
        public string CreateDbSqlite { get; set; }
        public List<SyncTableTemplateItem> Tables { get; set; }
    }
}
