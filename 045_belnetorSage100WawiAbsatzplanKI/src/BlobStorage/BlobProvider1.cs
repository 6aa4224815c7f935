using Renlarex.ApplicationServer.OfficeLine;
using Renlarex.Core.Security;
using Renlarex.Core.ServerEnvironment;
using Renlarex.OfficeLine.Engine;
using Renlarex.Settings.OfficeLine;
using Renlarex.Shared.BlobStorage;
using System;
using System.Collections.Generic;
using System.IO;

namespace belnetor.Sage100.Wawi.AbsatzplanKI.BlobStorage
{
    /// <summary>
    /// Reaches the blob storage through the configured remote registry and the token on the current
    /// service context's ticket, not through the context passed in.
    /// </summary>
    public class BlobProvider1
    {
        // Private Feld, um GetContainer zu füllen
        private IStorage _storage = null;
        private Renlarex.OfficeLine.Engine.Mandant _mandant = null;
        private IContainer _container = null;

        /// <summary>
        /// Klasse zum Zugriff auf den Blob-Storage
        /// </summary>
        /// <param name="mandant">Gültiger OfficeLine-Mandant</param>
        public BlobProvider1(Mandant mandant)
        {
            try
            {
                // Aufruf der Konfiguration
                ConfigurationAccess configCfg = (ConfigurationAccess)ConfigurationService.ConfigurationAccess;
                if (configCfg == null)
                {
                    throw new Exception("Kein Zugriff auf die Konfiguration");
                }

                // Aufruf der Registrierungsklasse für den Storage-Zugriff
                ServiceRegistryStorageRemoteRegistry remoteReg = new ServiceRegistryStorageRemoteRegistry(configCfg.RemoteRegistryServerName, configCfg.RemoteRegistryDefaultKey);
                // A constructor never returns null, so this check can never fire.
                if (remoteReg == null)
                {
                    throw new Exception("Kein Zugriff auf die Storage-Registry");
                }

                // Aufruf der ApplicationContext-Klasse
                ApplicationContext appContext = (ApplicationContext)ServiceContext.Current.ApplicationContext;
                if (appContext == null)
                {
                    throw new Exception("Kein Zugriff auf den Applikationskontext");
                }

                // Aufruf der AuthenticationTicket-Klasse
                TokenAuthenticationTicket ticket = (TokenAuthenticationTicket)appContext.Ticket;
                if (ticket == null)
                {
                    throw new Exception("Es wurde kein Ticket bereitgestellt");
                }

                // Initialisieren des IStorage-Interfaces
                IStorage storage = StorageProvider.GetBlobStorageWithToken(remoteReg, ticket.Token);
                if (storage == null)
                {
                    throw new Exception("Kein Zugriff auf den Blob-Storage");
                }

                _mandant = mandant;
                _storage = storage;
            }
            catch (Exception)
            {
                // The catch only rethrows, so every failure above reaches the caller unchanged.
                throw;
            }
        }

        //------------------------------------------------------------------------------

        private IContainer GetDataContainer()
        {
            IContainer container = _storage.GetContainerReference("Data");
            // The "Data" container is created on first access if it does not exist yet.
            container.CreateIfNotExists();
            return container;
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
                // The container is looked up once and then reused for the life of this instance.
                if (_container != null) return _container;

                _container = GetDataContainer();
                return _container;
            }
            catch (Exception)
            {
                throw;
            }
        }

        //------------------------------------------------------------------------------

        /// <summary>
        /// Liefert den Path im Blobstorage, nicht mandantenspezifisch wird nur der Datenbankname zurückgegeben ohne den parent Ordner im BlobStorage
        /// </summary>
        /// <param name="mandantSpecific">Wenn true, wird der mandantenspezifische Pfad im Blobstorage als path geliefert</param>
        /// <returns>Den Path im BlobStorage</returns>
        public string GetBlobPath(bool mandantSpecific)
        {
            try
            {
                List<string> paths;
                if (mandantSpecific)
                {
                    // DatasetName must contain at least one ';', otherwise index 1 throws. For
                    // example, "DB;123" gives "DB/123".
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
                // A missing blob yields an empty stream rather than an exception, so callers
                // cannot tell an absent file from an empty one.
                if (blob.Exists()) blob.DownloadToStream(memory);
                memory.Position = 0;
                return memory;
            }
            catch (Exception)
            {
                throw;
            }
        }

        //------------------------------------------------------------------------------

        /// <summary>Speichert einen Datenstrom im BlobStorage zur Weiterverarbeitung.</summary>
        /// <param name="stream">Datenstrom</param>
        /// <param name="fileName">Dateiname</param>
        /// <param name="mandantSpecfic">Sollen die Daten im Mandantenpfad oder in einem provider-generellen Pfad abgelegt werden</param>
        /// <param name="isPublic">Öffentlicher Zugriff erlaubt?</param>
        /// <param name="autoDelete">Sollen die Daten automatisch gelöscht werden</param>
        /// <param name="deleteAfterHours">die Anzahl der Stunden für das automatische Löschen des Blobs</param>
        public void PutStreamToBlobStorage(MemoryStream stream, string fileName, bool mandantSpecfic, bool isPublic, bool autoDelete, int deleteAfterHours = 0)
        {
            try
            {
                // Das Container-Objekt des BlobStorage holen
                IContainer Container = GetContainer();

                string blobPath = GetBlobPath(mandantSpecfic);
                string path = blobPath + "/" + fileName;
                IBlob blob = Container.GetBlobReference(path);
                // The blob is deleted first, so the upload fully replaces any earlier content and
                // metadata.
                blob.DeleteIfExists();
                blob.UploadFromStream(stream);

                // Metadata is fetched and written back only when there is something to set. A
                // single '|' is a plain bool OR here.
                if (autoDelete | isPublic)
                {
                    IMetadata metadata = blob.GetMetadata();
                    if (autoDelete)
                    {
                        // With deleteAfterHours left at 0, the blob is due for deletion at once.
                        metadata.AutoDeleteAfter = DateTime.Now.AddHours(deleteAfterHours);
                    }

                    if (isPublic)
                    {
                        metadata.Public = true;
                    }

                    blob.SetMetadata(metadata);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        //------------------------------------------------------------------------------

        /// <summary>Stellt das Löschen einer Datei aus dem BlobStorage zur Verfügung. Ist sie nach dem Löschen noch vorhanden, wird false zurückgegeben.</summary>
        /// <param name="fileName">Dateiname</param>
        /// <param name="mandantSpecfic">Sollen die Daten im Mandantenpfad oder in einem provider-generellen Pfad abgelegt werden</param>
        public bool DeleteBlobFromBlobStorage(string fileName, bool mandantSpecfic)
        {
            try
            {
                // Das Container-Objekt des BlobStorage holen
                IContainer Container = GetContainer();

                string blobPath = GetBlobPath(mandantSpecfic);
                string path = blobPath + "/" + fileName;
                IBlob blob = Container.GetBlobReference(path);
                blob.DeleteIfExists();
                // Returns true when the blob is gone after the call, including when it never
                // existed.
                return !blob.Exists();
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
