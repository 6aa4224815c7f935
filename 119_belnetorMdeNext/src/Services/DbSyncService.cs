/*
 * Synchronises the local SQLite database with the server. SynchDatabase sets up a sync provider
 * from the settings and reads the local bookmark. When a bookmark exists, it first uploads the
 * locally captured records newer than it, as gathered by GetUpload, and then runs the provider's
 * sync with the idle timer switched off. A private flag stops a second call from starting while
 * one is running. Exceptions are rethrown to the caller rather than shown.
 */
using belnetor.Mde.Next.Data;
using belnetor.Extensions.DataSync;
using System.Threading.Tasks;
using DbSyncProvider = belnetor.Extensions.DataSync.DbSyncProviderSqlite;
using belnetor.Mde.Next.Data.Services;
using Dapper;
using System;
using System.Linq;
using belnetor.Extensions.Data;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace belnetor.Mde.Next.Services
{
    public class DbSyncService : BaseDataProvider
    {
        /// <summary>
        /// True from the start of a SynchDatabase run until its finally block; a call that finds it
        /// set returns at once.
        /// </summary>
        private bool inSync = false;
        public DbSyncService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {

        }

        /// <summary>
        /// Collects this device's unsent data in one batch of twelve SELECTs, each filtered by
        /// MachineID and an id above bookmark.LastSync. Example: with LastSync 120, the batch
        /// includes documents with MdeBelID 121 and up, together with their images, load carriers,
        /// positions and references, plus feedback rows whose MdeRueckMeldungID is above 120.
        /// </summary>
        public static UploadDataset GetUpload(ISettingsService setService, SyncBookmark bookmark)
        {
            var upload = new UploadDataset();

            var qry = "select * from abaMdeBelege where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeBelegeBilder where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeBelegeLadungstraeger where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeBelegePositionen where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeBelegePositionenLadungstraeger where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeBelegePositionenReferenz where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeBelegePositionenReferenzCollis where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeBelegePositionenReferenzCh where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeBelegePositionenReferenzSn where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeBelegePositionenReferenzPal where MachineID = @MachineId and MdeBelID > @LastSync;";
            qry += "select * from abaMdeRueckmeldungen where MachineID = @MachineId and MdeRueckMeldungID > @LastSync;";
            qry += "select * from abaTmpMDEGescanntePositionen where MachineID = @MachineId and MdeBelID > @LastSync;";

            var conn = setService.LocalConnection;

            // The user-defined field definitions for documents and for positions are loaded first,
            // so those two result sets can be read together with their extra fields.
            var bufStore = UserDefinedFieldsProvider.GetUserDefinedFields(conn, null, ((UserDefinedFieldEntityBase)new MdeBeleg()).UserDefinedFieldsClassName);
            var posBufStore = UserDefinedFieldsProvider.GetUserDefinedFields(conn, null, ((UserDefinedFieldEntityBase)new MdeBelegPosition()).UserDefinedFieldsClassName);

            // Result sets must be consumed in exactly the order of the statements above, with
            // NextResult after each one; reordering either side would put rows into the wrong
            // lists.
            using (var reader = conn.ExecuteReader(qry, new { MachineId = setService.DeviceService.MachineId(), LastSync = bookmark.LastSync }))
            {
                upload.MdeBelege = DapperIntegration.ReadWithUserFields<MdeBeleg>(reader, bufStore).ToList();
                reader.NextResult();

                upload.MdeBelegeBilder = reader.Parse<MdeBelegeBilderItem>().ToList();
                reader.NextResult();

                upload.MdeBelegeLadungstraeger = reader.Parse<MdeBelegLadungstraeger>().ToList();
                reader.NextResult();

                upload.MdePositionen = DapperIntegration.ReadWithUserFields<MdeBelegPosition>(reader, posBufStore).ToList();
                reader.NextResult();

                upload.MdePositionenLaungstraeger = reader.Parse<MdeBelegPositionLadungstraeger>().ToList();
                reader.NextResult();

                upload.MdeReferenzen = reader.Parse<MdeBelegPositionReferenz>().ToList();
                reader.NextResult();

                upload.MdeCollies = reader.Parse<MdeBelegPositionReferenzColli>().ToList();
                reader.NextResult();

                upload.MdeChargen = reader.Parse<MdeBelegPositionReferenzCh>().ToList();
                reader.NextResult();

                upload.MdeSerien = reader.Parse<MdeBelegPositionReferenzSn>().ToList();
                reader.NextResult();

                upload.MdePaletten = reader.Parse<MdeBelegPositionReferenzPal>().ToList();
                reader.NextResult();

                upload.MdeRueckmeldungen = reader.Parse<MdeRueckMeldungenItem>().ToList();
                reader.NextResult();

                upload.GescanntePositionen = reader.Parse<GescanntePositionItem>().ToList();
            }
            return upload;
        }

        /// <summary>
        /// Posts the gathered dataset to the upload route; success gives true, and any failure
        /// propagates as an exception.
        /// </summary>
        private async Task<bool> Upload(SyncBookmark bookmark)
        {
            try
            {
                var up = GetUpload(this.SettingsService, bookmark);
                var endpoint = this.SettingsService.Host + "/api/upload/" + this.SettingsService.SelectedConnection.Name;
                await this.HttpRequestProvider.PostAsync(endpoint, up);
                return true;
            }
            catch
            {
                throw;
            }
        }

        public async Task SynchDatabase()
        {
            // A refused call returns before the try, so its finally does not clear the running
            // sync's guard or switch the idle timer back on.
            if (inSync) return;
            inSync = true;
            try
            {
                var dbSyncProvider = new DbSyncProvider();

                dbSyncProvider.Initialize(this.SettingsService.DeviceService.GetLocalStoragePath(),
                    this.SettingsService.SelectedConnection,
                    this.SettingsService.Host,
                    this.SettingsService.AppName,
                    this.SettingsService.AppVersion,
                    this.HttpRequestProvider,
                    SyncItemsDefinition.SyncItems,
                    Startup.ServiceProvider.GetRequiredService<ILoggerFactory>().CreateLogger<DbSyncProvider>());

                // Without a local bookmark nothing is uploaded, and the sync runs directly.
                var bookmark = dbSyncProvider.GetLocalBookmark();
                if (bookmark is object && await this.Upload(bookmark) == false) return;
                // The idle timer stays off while SyncAsync runs; the finally block switches it
                // back on.
                this.SettingsService.DeviceService.SwitchIdleTimer(false);
                await dbSyncProvider.SyncAsync(this.SettingsService.Online);
            }
            catch
            {
                throw;
            }
            finally
            {
                // Runs on every exit from the try, including the early return and exceptions, so
                // the guard is released for the next call.
                this.SettingsService.DeviceService.SwitchIdleTimer(true);
                inSync = false;
            }
        }

        /// <summary>
        /// Reads the server's sync timestamp as a long from the datasync route.
        /// </summary>
        public async Task<long> GetServerTimestamp()
        {
            try
            {
                var endpoint = this.SettingsService.Host + "/api/datasync/timestamp";
                return await this.HttpRequestProvider.GetAsync<long>(endpoint);
            }
            catch
            {
                throw;
            }
        }
    }
}
