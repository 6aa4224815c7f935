// Stand-in for the Renlarex host: the metadata of a blob (Renlarex.Shared.BlobStorage.IMetadata).
using System;

namespace Renlarex.Shared.BlobStorage
{
    public interface IMetadata
    {
        DateTime? AutoDeleteAfter { get; set; }
        bool Public { get; set; }
    }
}
