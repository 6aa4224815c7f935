/*
 * Moves files between a local folder and an FTP server. WebClient handles single uploads and
 * downloads, and FtpWebRequest handles deletes and directory listings. DownloadFtpDirectory lists
 * a remote directory and creates local folders for remote subdirectories, recursing into them. It
 * downloads each file into the matching local path and returns the local paths of the files
 * fetched at its own level. Credentials are attached only when a user name is given, except in the
 * listing path, which always builds a NetworkCredential.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Waage
{
    /// <summary>
    /// Klasse zum Lesen von Dateien von verschiedenen Quellen
    /// </summary>
    public static class FtpHelper
    {
        /// <summary>
        /// Lädt eine Datei auf den ftp-server
        /// </summary>
        public static void UploadFile(string ftpPath, string filePath, string fileName, string name, string pass)
        {
            // Without a user name no credentials are set, and the WebClient uses its default
            // (anonymous) login.
            WebClient wc = new WebClient();

            if (!string.IsNullOrEmpty(name))
                wc.Credentials = new NetworkCredential(name, pass);

            // The remote URL is built by plain string concatenation with "/", while the local
            // source uses Path.Combine, so ftpPath must not already end with a slash.
            wc.UploadFile(ftpPath + "/" + fileName, Path.Combine(filePath, fileName));
        }

        /// <summary>
        /// Lädt eine Datei vom ftp-Server herunter
        /// </summary>
        public static void DownloadFile(string ftpPath, string filePath, string fileName, string name, string pass)
        {
            WebClient wc = new WebClient();

            if (!string.IsNullOrEmpty(name))
                wc.Credentials = new NetworkCredential(name, pass);

            wc.DownloadFile(ftpPath + "/" + fileName, Path.Combine(filePath, fileName));
        }

        /// <summary>
        /// Löscht eine Datei
        /// </summary>
        public static void Delete(string ftpPath, string fileName, string name, string pass)
        {
            var ftpRequest = (FtpWebRequest)WebRequest.Create(ftpPath + "/" + fileName);

            if (!string.IsNullOrEmpty(name))
                ftpRequest.Credentials = new NetworkCredential(name, pass);

            ftpRequest.Method = WebRequestMethods.Ftp.DeleteFile;

            // GetResponse performs the delete; a missing file or denied access surfaces as a
            // WebException to the caller.
            var response = (FtpWebResponse)ftpRequest.GetResponse();
            response.Close();
        }

        /// <summary>
        /// Lädt Dateien von einem ftp-Server
        /// </summary>
        public static List<string> DownloadFtpDirectory(string ftpPath, string username, string password,
            string filePath, int? timeout, string fileExtension)
        {
            var credentials = new NetworkCredential(username, password);
            // The public overload always wraps the login in a NetworkCredential, even for a null
            // user name.
            return DownloadFtpDirectory(ftpPath, credentials, filePath, timeout, fileExtension);
        }

        /// <summary>
        /// Rekursiv Methode, um Daten vom FTP zu lesen
        /// </summary>
        private static List<string> DownloadFtpDirectory(string ftpPath, NetworkCredential credentials,
            string filePath, int? timeout, string fileExtension)
        {
            var downloadedFiles = new List<string>();
            
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create(ftpPath);
            request.Method = WebRequestMethods.Ftp.ListDirectoryDetails;
            request.Credentials = credentials;
            // A null or zero timeout falls back to 10000 ms; for example null gives 10000 and 5000
            // gives 5000. The timeout is set only on the listing request, not on the file
            // downloads.
            request.Timeout = timeout.GetValueOrDefault() != 0 ? timeout.GetValueOrDefault() : 10000;

            List<string> lines = new List<string>();
            
            try
            {
                // The whole listing is read into memory first, so the listing connection is closed
                // before any file is downloaded.
                using (var listResponse = (FtpWebResponse)request.GetResponse())
                using (Stream listStream = listResponse.GetResponseStream())
                using (var listReader = new StreamReader(listStream))
                {
                    while (!listReader.EndOfStream)
                        lines.Add(listReader.ReadLine());
                }

                foreach (string line in lines)
                {
                    // This parses a Unix-style listing line: at most 9 tokens, so a name that
                    // contains spaces stays whole in token 8. Shorter lines are skipped.
                    string[] tokens = line.Split(new[] { ' ' }, 9, StringSplitOptions.RemoveEmptyEntries);
                    // Summary lines such as "total 12" have fewer than nine tokens and are dropped
                    // here.
                    if (tokens.Length < 9)
                        continue;
                    string name = tokens[8];
                    string permissions = tokens[0];
                    string localFilePath = Path.Combine(filePath, name);

                    // A listed name that resolves outside the local target folder, for example one
                    // containing "..", is skipped and never written.
                    if (!IsInsideFolder(filePath, localFilePath))
                        continue;

                    // The extension filter runs before the directory check, so with an extension
                    // set a subdirectory is only entered if its own name's extension contains it.
                    if (!string.IsNullOrWhiteSpace(fileExtension))
                        if (!Path.GetExtension(localFilePath).ToLower().Contains(fileExtension.ToLower()))
                            continue;

                    //1. Unterverzeichnisse abholen
                    string fileUrl = ftpPath + (ftpPath.Right(1) != "/" ? "/" : "") + name;
                    // In a Unix-style listing a leading 'd' in the permission field marks a
                    // directory.
                    if (permissions[0] == 'd')
                    {
                        if (!Directory.Exists(localFilePath))
                            Directory.CreateDirectory(localFilePath);

                        // The recursion's result is discarded, so files fetched from
                        // subdirectories are not part of the returned list.
                        DownloadFtpDirectory(fileUrl + "/", credentials, localFilePath, timeout, fileExtension);
                        continue;
                    }

                    //2. Dateien abholen
                    try
                    {
                        // An old local copy is removed first; a failure here is ignored, because
                        // File.Create below truncates the file anyway.
                        if (File.Exists(localFilePath))
                            File.Delete(localFilePath);
                    }
                    catch (Exception)
                    {
                    }

                    FtpWebRequest request2 = (FtpWebRequest)WebRequest.Create(fileUrl);
                    request2.Method = WebRequestMethods.Ftp.DownloadFile;
                    request2.Credentials = credentials;

                    using (var downloadResponse = (FtpWebResponse)request2.GetResponse())
                    using (Stream downloadStream = downloadResponse.GetResponseStream())
                    using (Stream fileStream = File.Create(localFilePath))
                    {
                        // The file is copied in 10 KB chunks until Read returns 0 at the end of
                        // the stream.
                        byte[] buffer = new byte[10240];
                        int read;
                        while ((read = downloadStream.Read(buffer, 0, buffer.Length)) > 0)
                            fileStream.Write(buffer, 0, read);
                    }

                    // Each local path appears at most once in the result.
                    if (!downloadedFiles.Contains(localFilePath))
                        downloadedFiles.Add(localFilePath);
                }
            }
            catch (WebException)
            {
                // Both catch blocks rethrow unchanged, so any error aborts the listing and reaches
                // the caller.
                throw;
            }
            catch (Exception)
            {
                throw;
            }

            return downloadedFiles;
        }

        /// <summary>
        /// Prüft, ob ein lokaler Pfad innerhalb des Zielverzeichnisses liegt
        /// </summary>
        private static bool IsInsideFolder(string folder, string path)
        {
            // The base folder is made absolute and given exactly one trailing separator, so
            // "C:\data" accepts "C:\data\a.xml" but not "C:\data2\a.xml". An empty folder stands
            // for the current directory.
            string baseFull = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder)
                .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(path);
            // The prefix test ignores case.
            return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }
    }
}
