/*
 * One table's sync batch: Data[0] columns, later entries row values.
 */
using System;

namespace belnetor.Extensions.DataSync
{
    public class SyncDefinitionData
    {
        public string Table { get; set; } = "";
        public string[] Data { get; set; } = Array.Empty<string>();
    }
}
