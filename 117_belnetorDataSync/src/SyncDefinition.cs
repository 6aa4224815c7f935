using System.Collections.Generic;

namespace belnetor.Data.Sync
{
    /// <summary>
    /// Container for mobile definitions
    /// </summary>
    public record SyncDefinition
    {
        /// <summary>
        /// App id
        /// </summary>
        public int AppId { get; set; }
        /// <summary>
        /// App name
        /// </summary>
        public string AppName { get; set; }
        /// <summary>
        /// App version
        /// </summary>
        public string AppVersion { get; set; }
        /// <summary>
        /// Bookmark to overwrite data base
        /// </summary>
        public int? DbOverwriteBookmark { get; set; }
        /// <summary>
        /// Table definitions
        /// </summary>
        public List<SyncDefinitionTable> Tables { get; set; } = new();
    }

    /// <summary>
    /// Table definition for mobile
    /// </summary>
    public record SyncDefinitionTable
    {
        public int AppId { get; set; }
        public string TableName { get; set; } = "";
        public string? TableJoin { get; set; }
        /// <summary>
        /// Extra SQL applied when the request is online; FilterOffline is used otherwise.
        /// </summary>
        public string? FilterOnline { get; set; }
        public string? FilterOffline { get; set; }
        public string? UserFieldsClass { get; set; }
        /// <summary>
        /// Sync user fields of record any time
        /// </summary>
        public bool? SyncAllUserFields { get; set; }

        /// <summary>
        /// Error messages
        /// </summary>
        public string? Error { get; set; }
        
        /// <summary>
        /// Filled by GetDefinition with the columns whose TableName matches this table.
        /// </summary>
        public List<SyncDefinitionColumn> Columns { get; set; } = new();
        /// <summary>
        /// Filled from Error when loaded and joined back into it when saved.
        /// </summary>
        public List<string> Errors { get; set; } = new();
    }

    public class SyncDefinitionColumn
    {
        public int AppId { get; set; }
        public string TableName { get; set; } = "";
        public string ColumnName { get; set; } = "";
    }
}
