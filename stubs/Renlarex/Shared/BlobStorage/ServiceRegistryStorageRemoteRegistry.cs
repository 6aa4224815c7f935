// Stand-in for the Renlarex host: the registration through which the blob storage is reached
// (Renlarex.Shared.BlobStorage.ServiceRegistryStorageRemoteRegistry): remote registry server and key.
namespace Renlarex.Shared.BlobStorage
{
    public class ServiceRegistryStorageRemoteRegistry
    {
        public ServiceRegistryStorageRemoteRegistry(string serverName, string defaultKey)
        {
            ServerName = serverName;
            DefaultKey = defaultKey;
        }

        public string ServerName { get; }
        public string DefaultKey { get; }
    }
}
