// Stand-in for the Renlarex host: a container of the blob storage (Renlarex.Shared.BlobStorage.IContainer).
namespace Renlarex.Shared.BlobStorage
{
    public interface IContainer
    {
        void CreateIfNotExists();
        IBlob GetBlobReference(string path);
    }
}
