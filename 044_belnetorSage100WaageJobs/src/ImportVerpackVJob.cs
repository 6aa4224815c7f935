/*
 * Imports packaging-regulation data from the scales while holding an exclusive named multi-user
 * semaphore. One VerpackVManager is built for the configured import path and file extension. It
 * first downloads files from each scale that has both a transfer path and an FTP path, then
 * imports everything in a single call. Download always runs before import, inside the same lock.
 * Errors gathered by the manager are copied into the job's own error list and written to the trace
 * log.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Waage;
using Renlarex.Core.ExecutableProcess;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Waage.Jobs
{
    public class ImportVerpackVJob : PrepareExecuteProcessBase
    {
        /// <summary>
        /// Acquired in exclusive mode, this name keeps two runs of the import from overlapping.
        /// </summary>
        public const string SemphoreAutoverarbeiten = "Waage: Import Daten Verpackungsverordnung";

        private readonly string _importPath;
        private readonly string _fileExtension;

        public ImportVerpackVJob(Mandant man, string importPath, string fileExtension) : base(man) 
        {
            _importPath = importPath;
            _fileExtension = fileExtension;
        }

        public override void Execute()
        {
            // The using block disposes the semaphore when the job ends, also when download or
            // import throws.
            using (Semaphore sep = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.Exclusive))
            {
                // Semaphore konnte nicht aufgerufen werden
                if (sep.Failed)
                {
                    // On a failed acquisition the job returns with no error recorded and nothing
                    // downloaded or imported.
                    return;
                }

                var verpackVManager = new VerpackVManager(Mandant, _fileExtension);                
                verpackVManager.AddPath(_importPath);

                DownloadFiles(verpackVManager);
                ImportFiles(verpackVManager);

                // With no manager errors the job's Errors list is left untouched.
                if (verpackVManager.Errors.Any())
                {
                    verpackVManager.Errors.CopyTo(Errors);

                    TraceLog.LogError(verpackVManager.Errors.GetDescriptionSummary());
                }
            }
        }

        private void DownloadFiles(VerpackVManager verpackVManager)
        {
            // A scale with a blank transfer path or a blank FTP path is skipped; of three scales
            // where one has an empty FtpPath, two are downloaded and the meter runs to two.
            var waagen = belnetor.Waage.Core.WaageProviderFactory.GetWaagen(Mandant.Benutzer.Name, Mandant.MainDevice.RealConnection(), Mandant.Id)
                .Where(o => !string.IsNullOrWhiteSpace(o.TransferPath) && !string.IsNullOrWhiteSpace(o.FtpConnection.FtpPath));

            Message.DoMeterInit(Jobs.Properties.Resources.InfoProcessingAbrufVerpackVDataWaage, waagen.Count());

            foreach (var waage in waagen)
            {
                verpackVManager.DownloadFiles(waage);

                Message.DoMeterUpdate();
            }

            Message.DoMeterRemove();
        }

        private void ImportFiles(VerpackVManager verpackVManager)
        {
            // The meter is sized by the path count but advanced only once, after Import has
            // finished.
            Message.DoMeterInit(Jobs.Properties.Resources.InfoProcessingImportVerpackVData, verpackVManager.PathList.Count());
            verpackVManager.Import();
            Message.DoMeterUpdate();
            Message.DoMeterRemove();
        }

        public override void Prepare()
        {
            // do nothing
        }
    }
}
