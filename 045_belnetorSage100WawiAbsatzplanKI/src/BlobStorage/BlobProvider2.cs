using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.BlobStorage;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.IO;

namespace belnetor.Sage100.Wawi.AbsatzplanKI.BlobStorage
{
    /// <summary>
    /// Goes through BlobStorageHelper instead of building its own storage access. Reads use the
    /// container for the mandant's credential name, while writes and deletes go through the
    /// helper's own path handling.
    /// </summary>
    public class BlobProvider2
    {
        // Private Feld, um GetContainer zu füllen
        private BlobStorageHelper _blobStorageHelper = null;
        private IContainer _container = null;
        private Renlarex.OfficeLine.Engine.Mandant _mandant = null;
        private ApplicationContext _context = null;

        /// <summary>
        /// Klasse zum Zugriff auf den Blob-Storage
        /// </summary>
        /// <param name="mandant">Gültiger OfficeLine-Mandant</param>
        /// <param name="context">Ausführungslaufzeitinformationen</param>
        public BlobProvider2(Mandant mandant, ApplicationContext context)
        {
            _blobStorageHelper = new BlobStorageHelper();
            _mandant = mandant;
            _context = context;
        }

        //------------------------------------------------------------------------------

        /// <summary>
        /// Zugriff auf den privaten Datencontainer im BlobStorage.
        /// Einstiegspunkt für alle Storage-Arbeiten
        /// </summary>
        /// <returns></returns>
        private IContainer GetContainer()
        {
            try
            {
                // The container is looked up once per instance and then reused.
                if (_container != null) return _container;

                _container = BlobStorageHelper.GetDataContainer(_mandant.Credential.Name);
                return _container;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Liefert den Path im Blobstorage, nicht mandantenspezifisch wird nur der Datenbankname zurückgegeben ohne den parent Ordner im BlobStorage
        /// </summary>
        /// <param name="mandantSpecific">Wenn true, wird der mandantenspezifische Pfad im Blobstorage als path geliefert</param>
        /// <returns>Den Path im BlobStorage</returns>
        private string GetBlobPath(bool mandantSpecific)
        {
            try
            {
                List<string> paths;
                if (mandantSpecific)
                {
                    // DatasetName must contain at least one ';', otherwise index 1 throws.
                    paths = new List<string> { _mandant.DatasetName.Split(';')[0], _mandant.DatasetName.Split(';')[1] };
                }
                else
                {
                    paths = new List<string> { _mandant.DatasetName.Split(';')[0] };
                }

                return string.Join("/", paths.ToArray());
            }
            catch (Exception)
            {
                throw;
            }
        }

        //------------------------------------------------------------------------------

        /// <summary>
        /// Holt sich das File aus dem BlobStorage
        /// </summary>
        /// <param name="fileName">Name des Blobs</param>
        /// <param name="mandantSpecfic">Handelt es sich um ein Mandantenspezifische Datei?</param>
        /// <returns>Datei - Inhalt</returns>
        public MemoryStream GetStreamFromBlobStorage(string fileName, bool mandantSpecfic)
        {
            try
            {
                IContainer Container = GetContainer();

                MemoryStream memory = new MemoryStream();

                string blobPath = GetBlobPath(mandantSpecfic);
                string path = blobPath + "/" + fileName;
                IBlob blob = Container.GetBlobReference(path);
                // A missing blob gives an empty stream positioned at 0, so callers see it as a
                // file with no lines.
                if (blob.Exists()) blob.DownloadToStream(memory);
                memory.Position = 0;
                return memory;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>Speichert einen Datenstrom im BlobStorage zur Weiterverarbeitung.</summary>
        /// <param name="blob">Dateninhalt</param>
        /// <param name="fileName">Dateiname</param>
        /// <param name="mandantSpecfic">Sollen die Daten im Mandantenpfad oder in einem provider-generellen Pfad abgelegt werden</param>
        /// <param name="autoDelete">Sollen die Daten automatisch gelöscht werden</param>
        /// <param name="deleteAfterHours">die Anzahl der Stunden für das automatische Löschen des Blobs</param>
        public void PutBlobToBlobStorage(byte[] blob, string fileName, bool mandantSpecfic, bool autoDelete, int deleteAfterHours = 0)
        {
            try
            {
                if (mandantSpecfic)
                {
                    if (autoDelete)
                    {
                        // The mandant-specific overloads take the application context, while the
                        // general ones take the credential name. With deleteAfterHours at 0, the
                        // expiry is now.
                        _blobStorageHelper.StoreBlobMandantSpecific(ref blob, string.Empty, fileName, _context, DateTime.Now.AddHours(deleteAfterHours));
                    }
                    else
                    {
                        _blobStorageHelper.StoreBlobMandantSpecific(ref blob, string.Empty, fileName, _context);
                    }
                }
                else
                {
                    if (autoDelete)
                    {
                        _blobStorageHelper.StoreBlob(ref blob, _mandant.Credential.Name, string.Empty, fileName, DateTime.Now.AddHours(deleteAfterHours));
                    }
                    else
                    {
                        _blobStorageHelper.StoreBlob(ref blob, _mandant.Credential.Name, string.Empty, fileName);
                    }
                }
            }
            catch (Exception)
            {

                throw;
            }
        }


        /// <summary>Stellt das Löschen einer Datei aus dem BlobStorage zur Verfügung. Ist sie nach dem Löschen noch vorhanden, wird false zurückgegeben.</summary>
        /// <param name="fileName">Dateiname</param>
        /// <param name="mandantSpecfic">Sollen die Daten im Mandantenpfad oder in einem provider-generellen Pfad abgelegt werden</param>
        public bool DeleteBlobFromBlobStorage(string fileName, bool mandantSpecfic)
        {
            try
            {
                if (mandantSpecfic)
                {
                    // Unlike the read path, deletion goes through the helper, so its path layout
                    // is decided there, not by GetBlobPath.
                    return _blobStorageHelper.DeleteBlobMandantSpecific(string.Empty, fileName, _context);
                }
                else
                {
                    return _blobStorageHelper.DeleteBlob(_mandant.Credential.Name, string.Empty, fileName);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
