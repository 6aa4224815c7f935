// Own type the first commit names but does not hold: prints a prepared document file (ErwDruckBelege.Dokumente) on a
// printer through the system's print spooler (CUPS `lp`).
using System;
using System.Diagnostics;

namespace belnetor.Sage100.Wawi.ErwDruck.Helper
{
    public static class ErwDruckDocumentPrintHelper
    {
        public static void Print(string file, string printer)
        {
            var start = new ProcessStartInfo("lp", (string.IsNullOrWhiteSpace(printer) ? "" : "-d \"" + printer + "\" ") + "\"" + file + "\"")
            {
                UseShellExecute = false,
                RedirectStandardError = true
            };
            using (var process = Process.Start(start))
            {
                var error = process.StandardError.ReadToEnd();
                process.WaitForExit();
                if (process.ExitCode != 0) throw new InvalidOperationException("Druck von " + file + " auf " + printer + " fehlgeschlagen: " + error);
            }
        }
    }
}
