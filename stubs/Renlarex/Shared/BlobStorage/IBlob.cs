// Stand-in for the Renlarex host: one blob of a container (Renlarex.Shared.BlobStorage.IBlob).
using System.IO;

namespace Renlarex.Shared.BlobStorage
{
    public interface IBlob
    {
        bool Exists();
        void DownloadToStream(Stream target);
        void UploadFromStream(Stream source);
        bool DeleteIfExists();
        IMetadata GetMetadata();
        void SetMetadata(IMetadata metadata);
    }
}
