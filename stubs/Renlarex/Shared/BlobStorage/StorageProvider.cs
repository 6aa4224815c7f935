// Stand-in for the Renlarex host: the blob storage (Renlarex.Shared.BlobStorage.StorageProvider). The storage is a folder:
// $RENLAREX_BLOBSTORAGE, else "blobstorage" in the current folder; a container is a subfolder, a blob a file under it
// (its path's "/" as folders), the metadata a "<blob>.meta" file beside it.
using System;
using System.Globalization;
using System.IO;

namespace Renlarex.Shared.BlobStorage
{
    public static class StorageProvider
    {
        public static string Root => Path.GetFullPath(Environment.GetEnvironmentVariable("RENLAREX_BLOBSTORAGE") ?? "blobstorage");

        /// <summary>The storage registered under <paramref name="registry"/>, opened with the caller's token.</summary>
        public static IStorage GetBlobStorageWithToken(ServiceRegistryStorageRemoteRegistry registry, string token) => new FolderStorage(Root);

        internal class FolderStorage : IStorage
        {
            private readonly string _root;
            public FolderStorage(string root) { _root = root; }
            public IContainer GetContainerReference(string name) => new FolderContainer(Path.Combine(_root, name));
        }

        internal class FolderContainer : IContainer
        {
            private readonly string _folder;
            public FolderContainer(string folder) { _folder = folder; }
            public void CreateIfNotExists() => Directory.CreateDirectory(_folder);
            public IBlob GetBlobReference(string path) => new FileBlob(Path.Combine(_folder, path.Replace('/', Path.DirectorySeparatorChar)));
        }

        internal class Metadata : IMetadata
        {
            public DateTime? AutoDeleteAfter { get; set; }
            public bool Public { get; set; }
        }

        internal class FileBlob : IBlob
        {
            private readonly string _file;
            public FileBlob(string file) { _file = file; }
            private string MetaFile => _file + ".meta";
            public bool Exists() => File.Exists(_file);
            public void DownloadToStream(Stream target)
            {
                using (var f = File.OpenRead(_file)) f.CopyTo(target);
            }
            public void UploadFromStream(Stream source)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(_file));
                using (var f = File.Create(_file)) source.CopyTo(f);
            }
            public bool DeleteIfExists()
            {
                if (!File.Exists(_file)) return false;
                File.Delete(_file);
                if (File.Exists(MetaFile)) File.Delete(MetaFile);
                return true;
            }
            public IMetadata GetMetadata()
            {
                var m = new Metadata();
                if (!File.Exists(MetaFile)) return m;
                foreach (var line in File.ReadAllLines(MetaFile))
                {
                    if (line.StartsWith("AutoDeleteAfter=")) m.AutoDeleteAfter = DateTime.Parse(line.Substring(16), CultureInfo.InvariantCulture);
                    if (line == "Public=True") m.Public = true;
                }
                return m;
            }
            public void SetMetadata(IMetadata metadata) =>
                File.WriteAllLines(MetaFile, new[] { "AutoDeleteAfter=" + (metadata.AutoDeleteAfter?.ToString("s", CultureInfo.InvariantCulture) ?? string.Empty), "Public=" + metadata.Public });
        }
    }
}
