/*
 * Sends pending commands and packaging-regulation data to the scales, holding an exclusive named
 * semaphore for the whole run. The VerpackVManager is built for the upload path and file
 * extension. Each scale that has both a transfer path and an FTP path first has its stored
 * commands handled by ExecuteWaageCommands, and then has files uploaded to it. Manager errors are
 * copied into the job's errors and logged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Waage;
using belnetor.Sage100.Wawi.Waage.Helpers;
using belnetor.Sage100.Wawi.Waage.RENROZO.Helper;
using Renlarex.Core.ExecutableProcess;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Waage.Jobs
{
    public class UploadVerpackVJob : PrepareExecuteProcessBase
    {
        public const string SemphoreAutoverarbeiten = "Waage: Upload Daten Verpackungsverordnung";

        private readonly string _uploadPath;
        private readonly string _fileExtension;

        public UploadVerpackVJob(Mandant man, string uploadPath, string fileExtension) : base(man) 
        {
            _uploadPath = uploadPath;
            _fileExtension = fileExtension;
        }

        public override void Execute()
        {
            using (Semaphore sep = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.Exclusive))
            {
                // Semaphore konnte nicht aufgerufen werden
                if (sep.Failed)
                {
                    return;
                }

                var verpackVManager = new VerpackVManager(Mandant, _fileExtension);                
                verpackVManager.AddPath(_uploadPath);

                // Overload resolution on the VerpackVManager argument selects the private
                // per-scale loop, not a recursive call.
                Execute(verpackVManager);

                if (verpackVManager.Errors.Any())
                {
                    verpackVManager.Errors.CopyTo(Errors);

                    TraceLog.LogError(verpackVManager.Errors.GetDescriptionSummary());
                }
            }
        }

        private void Execute(VerpackVManager verpackVManager)
        {
            var waagen = belnetor.Waage.Core.WaageProviderFactory.GetWaagen(Mandant.Benutzer.Name, Mandant.MainDevice.RealConnection(), Mandant.Id)
                .Where(o => !string.IsNullOrWhiteSpace(o.TransferPath) && !string.IsNullOrWhiteSpace(o.FtpConnection.FtpPath));

            // The meter counts only the filtered scales and advances by one step per scale.
            Message.DoMeterInit(Jobs.Properties.Resources.InfoProcessingUploadVerpackVOrder, waagen.Count());

            foreach (var waage in waagen)
            {
                ExecuteWaageCommands(waage);

                verpackVManager.UploadFiles(waage, true);

                Message.DoMeterUpdate();
            }

            Message.DoMeterRemove();
        }

        private void ExecuteWaageCommands(belnetor.Waage.Core.Waage waage)
        {
            var list = WaageCommandData.Get(Mandant, waage.WaageId);

            // Command names are lower-cased before comparing, so "Start" and "START" both match;
            // all start commands for this scale are passed to GenerateOrderFiles as one list.
            // Names other than start, pause and ende are not acted on.
            VerpackungHelper.GenerateOrderFiles(Mandant, waage, list.Where(o => o.WaageCommand.ToLower() == "start").ToList());            
            
            foreach (var item in list.Where(o => o.WaageCommand.ToLower() == "pause"))
            {
                // A null BelId is sent as 0. Each pause command is flagged as imported right after
                // it is sent, so if a later one throws, the earlier ones stay flagged.
                WaageHelper.WaageCommandPause(waage, item.BelId ?? 0, 3);

                WaageCommandData.SetImportiertKennzeichen(Mandant, item);
            }

            foreach (var item in list.Where(o => o.WaageCommand.ToLower() == "ende"))
            {
                // End commands are handled only after every pause command, each flagged right
                // after it is sent.
                WaageHelper.WaageCommandEnde(waage, item.BelId ?? 0, 3);

                WaageCommandData.SetImportiertKennzeichen(Mandant, item);
            }
        }

        public override void Prepare()
        {
            // do nothing
        }
    }
}
