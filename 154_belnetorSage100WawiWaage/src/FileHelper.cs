/*
 * Static file-system helpers for the import folders. Files are listed from one directory,
 * optionally filtered by extension. A processed file is moved into an "Archiv" subfolder next to
 * it, or into a "Fail" subfolder together with a .txt file holding the error text. Both target
 * folders are created on demand by GetPath, and the moved files get a second-resolution timestamp
 * appended to their name.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Waage
{
    public static class FileHelper
    {
        /// <summary>
        /// Prüft, ob ein Verzeichnis existiert
        /// </summary>
        /// <returns>True: Verzeichnis existiert</returns>
        public static bool PathExist(string path)
        {
            return Directory.Exists(path);
        }

        /// <summary>
        /// Holt alle Dateien von einem Pfad
        /// </summary>
        public static List<string> GetFiles(string path, string fileExtension, string searchPattern = null)
        {
            // Without a search pattern every file matches; subfolders such as Archiv and Fail are
            // never searched because only the top directory is read.
            var files = Directory.GetFiles(path, string.IsNullOrWhiteSpace(searchPattern) ? "*.*" : searchPattern,
                SearchOption.TopDirectoryOnly);

            // The extension check is a case-sensitive substring test on the extension including
            // its dot, so "xml" matches ".xml" and also ".xmlbak".
            if (string.IsNullOrWhiteSpace(fileExtension))
                return files.ToList();
            else
                return files.Where(file => Path.GetExtension(file).Contains(fileExtension)).ToList();
        }

        /// <summary>
        /// Verschiebt eine Datei in das Archiv
        /// </summary>
        public static void MoveToArchiv(string filename)
        {
            string destFolder = GetPath(filename, "Archiv");
            // The timestamp keeps archive names unique across repeated imports.
            File.Move(filename, Path.Combine(destFolder, string.Format("{0}_{1:yyyyMMddHHmmss}{2}", Path.GetFileNameWithoutExtension(filename), DateTime.Now, Path.GetExtension(filename))));
        }

        /// <summary>
        /// Verschiebt die Datei in das Fail-Verzeichnis
        /// </summary>
        public static void MoveToFail(string filename, string exception)
        {
            string destFolder = GetPath(filename, "Fail");

            // The error text goes to "<name>_<timestamp>.txt" in the Fail folder, next to the
            // moved original "<name>_<timestamp><ext>".
            string failFile = Path.Combine(destFolder, string.Format("{0}_{1:yyyyMMddHHmmss}.txt",
                                                               Path.GetFileNameWithoutExtension(filename), DateTime.Now));

            string fileWithDatetime = Path.Combine(destFolder, string.Format("{0}_{1:yyyyMMddHHmmss}{2}",
                                                               Path.GetFileNameWithoutExtension(filename), DateTime.Now,
                                                               Path.GetExtension(filename)));

            // The error file is written before the move, so a failing move still leaves the error
            // text behind.
            CreateFailFile(destFolder, failFile, exception);
            File.Move(filename, Path.Combine(destFolder, Path.GetFileName(fileWithDatetime)));
        }

        /// <summary>
        /// Legt die Fail-Datei an
        /// </summary>
        private static void CreateFailFile(string path, string filename, string exception)
        {
            // The target is rebuilt from the folder and the name without extension plus ".txt",
            // which yields the same file as the failFile path passed in.
            using (StreamWriter sw = File.CreateText(Path.Combine(path, Path.GetFileNameWithoutExtension(filename) + ".txt")))
            {
                sw.WriteLine(exception);
            }
        }

        /// <summary>
        /// Ermittlung des Pfades für die Files
        /// </summary>
        private static string GetPath(string fileName, string subFolder)
        {
            // For a bare file name without a directory, GetDirectoryName yields an empty string
            // and the subfolder is taken relative to the working directory.
            string destFolder = Path.Combine(Path.GetDirectoryName(fileName), subFolder);

            if (!Directory.Exists(destFolder))
                Directory.CreateDirectory(destFolder);

            return destFolder;
        }
    }
}
