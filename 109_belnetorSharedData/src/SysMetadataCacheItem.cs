/*
 * Row shape for the metadata-cache and package queries; each query fills only the columns it
 * selects and leaves the rest null.
 */
namespace belnetor.Shared.Data
{
    public class SysMetadataCacheItem
    {
        public string KeyValue { get; set; }
        public string Name { get; set; }

        public string PartnerId { get; set; }
        public string PackageId { get; set; }
        public string GroupName { get; set; }
        public string Title { get; set; }
    }
}
