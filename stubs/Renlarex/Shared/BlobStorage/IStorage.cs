// Stand-in for the Renlarex host: the blob storage service (Renlarex.Shared.BlobStorage.IStorage): named containers of blobs.
namespace Renlarex.Shared.BlobStorage
{
    public interface IStorage
    {
        IContainer GetContainerReference(string name);
    }
}
