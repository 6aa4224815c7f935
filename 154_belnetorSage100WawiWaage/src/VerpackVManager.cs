/*
 * Runs the file exchange with one or more scales for one client. DownloadFiles fetches files from
 * a scale's FTP server into its transfer path, registers that path and deletes the fetched files
 * on the server. UploadFiles sends each prepared order file from a registered path to the scale as
 * Order.xml and archives it. Import walks the registered paths, rejects files already found in the
 * archive, stores statistics and weighing files in the database and archives or fails them. Import
 * and UploadFiles only see paths added through AddPath, which DownloadFiles calls after a
 * successful download. Failures are collected in Errors instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using belnetor.Sage100.Wawi.Waage.Helpers;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.Waage.Core;

namespace belnetor.Sage100.Wawi.Waage
{
    public class VerpackVManager
    {
        #region Members

        private readonly Mandant _mandant;
        private string _fileExtension;
        /// <summary>
        /// Errors collects all failures of the three operations, so callers check it after each
        /// run.
        /// </summary>
        public ApplicationStateInfo Errors = new ApplicationStateInfo();

        private const string FilenameOrder = "Order.xml";

        /// <summary>
        /// Holds lower-cased, distinct folder paths.
        /// </summary>
        public List<string> PathList = new List<string>();

        #endregion

        #region Ctor.

        public VerpackVManager(Mandant mandant, string fileExtension)
        {
            _mandant = mandant;
            _fileExtension = fileExtension;
        }

        #endregion

        #region Methods

        public void AddPath(string path)
        {
            // Paths are compared and stored in lower case, so two spellings that differ only by
            // case count as one entry.
            if (PathList.Contains(path.ToLower()))
                return;

            PathList.Add(path.ToLower());
        }

        /// <summary>
        /// Lädt alle Dateien vom FTP herunter
        /// </summary>
        public void DownloadFiles(belnetor.Waage.Core.Waage waage)
        {
            try
            {
                var files = FtpHelper.DownloadFtpDirectory(waage.FtpConnection.FtpPath, waage.FtpConnection?.FtpUser,
                    waage.FtpConnection?.FtpPass, waage.TransferPath, waage.TCPIPConnection?.Timeout, _fileExtension);

                // The path is registered only when the download did not throw.
                AddPath(waage.TransferPath);
                // Only the files returned by the download are deleted on the server.
                DeleteFilesFromFtp(waage, files);
            }
            catch (Exception ex)
            {
                Errors.AppendException(ex);
            }
        }

        public void UploadFiles(belnetor.Waage.Core.Waage waage, bool startCommand)
        {
            foreach (var path in PathList)
            {
                var _waageWorkFolder = Path.Combine(path, $"{waage.WaageId.ToString().PadLeft(2, '0')}");
                if (!Directory.Exists(_waageWorkFolder)) continue;

                //1. Alle Dateien im Waagen-Ordner auslesen...
                var startFiles = FileHelper.GetFiles(_waageWorkFolder, _fileExtension);

                foreach (var file in startFiles)
                {
                    var fileInfo = Path.GetFileName(file);

                    // The test ignores case; the copied "Order.xml" has no underscore, so it is
                    // never picked up again as a source.
                    if (!fileInfo.ToLower().Contains("order_"))
                        continue;

                    //Waage kann nur die Order.xml lesen...
                    try
                    {
                        // The document id is the part after the first underscore; for example
                        // "Order_4711.xml" gives 4711.
                        var belId = Path.GetFileNameWithoutExtension(file).Split('_')[1].ToInt32();
                        var fileDest = Path.Combine(_waageWorkFolder, FilenameOrder);

                        File.Copy(file, fileDest, true);

                        //Order.xml auf FTP kopieren
                        FtpHelper.UploadFile(waage.FtpConnection?.FtpPath, _waageWorkFolder, FilenameOrder, 
                            waage.FtpConnection?.FtpUser, waage.FtpConnection?.FtpPass);

                        // die Datei ins Archive verschieben
                        FileHelper.MoveToArchiv(file);

                        if (startCommand)
                            WaageHelper.WaageCommandStart(waage, belId, (int)WaageCommand.SendTransfer);
                    }
                    catch (Exception ex)
                    {
                        // A failing file is logged and left in place, so it is tried again on the
                        // next run, while the remaining files are still processed.
                        Errors.AppendError(25020,
                        $"Start-Datei {fileInfo} kann nicht an Waage {waage.WaageId} bereitgestellt werden: {ex.Message}");
                    }

                }
            }
            
        }

        public void Import()
        {
            try
            {
                foreach (var path in PathList)
                {
                    // Only the top level of each path is read, so the Archiv and Fail subfolders
                    // are not imported.
                    var fileList = FileHelper.GetFiles(path, _fileExtension);
                    foreach (var file in fileList)
                    {
                        var fileInfo = Path.GetFileNameWithoutExtension(file);
                        // A file counts as already imported if any archived file starts with its
                        // name and the name is not continued by a further letter or digit.
                        var filesInArchive = FileHelper.GetFiles(Path.Combine(path, "Archiv"), _fileExtension, $"{fileInfo}*")
                            .Where(f =>
                            {
                                var archivName = Path.GetFileName(f);
                                return archivName.Length <= fileInfo.Length || !char.IsLetterOrDigit(archivName[fileInfo.Length]);
                            });

                        if (filesInArchive.Any())
                        {
                            string msg = $"Datei '{file}' bereits importiert.";
                            Errors.AppendError(25020, msg);

                            try
                            {
                                // Errors while moving a duplicate to Fail are ignored; the error
                                // entry is already recorded.
                                FileHelper.MoveToFail(Path.Combine(path, file), msg);
                            }
                            catch (Exception ) { }
                            
                            continue;
                        }

                        try
                        {

                            // Each import method checks the file name itself, so a file that
                            // matches neither stays in the folder and is seen again on every run.
                            ImportStatistic(path, file);
                            ImportOrders(path, file);
                        }
                        catch (Exception ex)
                        {
                            Errors.AppendError(25020, $"Datei '{file}': {ex.Message}");

                            // This move is not guarded, so an error here reaches the outer catch
                            // and ends the import of all remaining files and paths.
                            FileHelper.MoveToFail(Path.Combine(path, file), ex.Message);
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                Errors.AppendException(ex);
            }
        }
        #endregion

        #region Privates

        private void DeleteFilesFromFtp(belnetor.Waage.Core.Waage waage, List<string> files)
        {

            foreach (var file in files)
            {
                var filename = Path.GetFileName(file);

                try
                {
                    FtpHelper.Delete(waage.FtpConnection?.FtpPath, filename, waage.FtpConnection?.FtpUser, waage.FtpConnection?.FtpPass);
                }
                catch (Exception ex)
                {
                    // When the server copy cannot be deleted, the local copy goes to Fail and is
                    // not imported.
                    FileHelper.MoveToFail(Path.Combine(waage.TransferPath, filename), ex.Message);
                    Errors.AppendError(25020, $"Waage {waage.WaageId}: Fehler beim Löschen von Datei {filename} vom FTP ({ex.Message}).");
                }
            }

        }

        private void ImportStatistic(string importPath, string filename)
        {
            // Only files whose name contains "statistik", in any case, are handled here.
            if (!filename.ToLower().Contains("Statistik".ToLower()))
                return;

            try
            {
                var stat = VerpackVTools.GetStatistic(importPath, filename);

                VerpackVData.Insert(_mandant, stat);

                // At this point the data is already stored; if archiving fails, MoveFile moves the
                // file to Fail instead.
                MoveFile(importPath, filename);

            }
            catch (System.Exception)
            {
                throw;
            }
        }

        private void ImportOrders(string importPath, string filename)
        {
            // Only files whose name contains "gewichte", in any case, are handled here.
            if (!filename.ToLower().Contains("Gewichte".ToLower()))
                return;

            try
            {
                var orders = VerpackVTools.GetOrderInList(importPath, filename);

                // All weighing records of one file are inserted before the file is archived.
                VerpackVData.Insert(_mandant, orders);

                MoveFile(importPath, filename);
            }
            catch (System.Exception)
            {
                throw;
            }
        }

        private void MoveFile(string importPath, string filename)
        {
            try
            {
                FileHelper.MoveToArchiv(Path.Combine(importPath, filename));
            }
            catch (Exception e)
            {
                // An archiving error is not passed on, so the import still counts as done.
                FileHelper.MoveToFail(Path.Combine(importPath, filename), e.Message);
            }
        }
        #endregion

    }
}
