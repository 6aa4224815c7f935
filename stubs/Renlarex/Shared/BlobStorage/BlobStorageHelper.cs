// Stand-in for the Renlarex host: the helper over the blob storage (Renlarex.Shared.BlobStorage.BlobStorageHelper).
// Everything lies in the container "Data" of StorageProvider's storage; a company's blobs under
// "<database>/<company>/" (the Mandant's DatasetName "database;company"), the general ones under "<credential>/".
using System;
using System.IO;
using System.Linq;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.Shared.BlobStorage
{
    public class BlobStorageHelper
    {
        public static IContainer GetDataContainer(string credentialName)
        {
            var c = new StorageProvider.FolderStorage(StorageProvider.Root).GetContainerReference("Data");
            c.CreateIfNotExists();
            return c;
        }

        private static string Join(params string[] parts) => string.Join("/", parts.Where(p => !string.IsNullOrEmpty(p)));

        private static string MandantPath(ApplicationContext context) => (context?.Mandant?.DatasetName ?? string.Empty).Replace(';', '/');

        private static void Store(byte[] blob, string path, DateTime? deleteAfter)
        {
            var b = GetDataContainer(null).GetBlobReference(path);
            b.DeleteIfExists();
            using (var s = new MemoryStream(blob)) b.UploadFromStream(s);
            if (deleteAfter.HasValue)
            {
                var m = b.GetMetadata();
                m.AutoDeleteAfter = deleteAfter;
                b.SetMetadata(m);
            }
        }

        public void StoreBlobMandantSpecific(ref byte[] blob, string folder, string fileName, ApplicationContext context) => Store(blob, Join(MandantPath(context), folder, fileName), null);
        public void StoreBlobMandantSpecific(ref byte[] blob, string folder, string fileName, ApplicationContext context, DateTime deleteAfter) => Store(blob, Join(MandantPath(context), folder, fileName), deleteAfter);
        public void StoreBlob(ref byte[] blob, string credentialName, string folder, string fileName) => Store(blob, Join(credentialName, folder, fileName), null);
        public void StoreBlob(ref byte[] blob, string credentialName, string folder, string fileName, DateTime deleteAfter) => Store(blob, Join(credentialName, folder, fileName), deleteAfter);

        public bool DeleteBlobMandantSpecific(string folder, string fileName, ApplicationContext context)
        {
            var b = GetDataContainer(null).GetBlobReference(Join(MandantPath(context), folder, fileName));
            b.DeleteIfExists();
            return !b.Exists();
        }

        public bool DeleteBlob(string credentialName, string folder, string fileName)
        {
            var b = GetDataContainer(credentialName).GetBlobReference(Join(credentialName, folder, fileName));
            b.DeleteIfExists();
            return !b.Exists();
        }
    }
}
