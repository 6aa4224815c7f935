/*
 * Reads printer names: the default one and every installed one.
 */
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Linq;

namespace belnetor.Shared
{
    /// <summary>
    /// The printers installed on this machine.
    /// </summary>
    public static class PrintersData
    {
        public static string GetDefaultPrinter() => new PrinterSettings().PrinterName;

        /// <summary>
        /// InstalledPrinters is a non-generic collection, so Cast gives typed names for the list.
        /// </summary>
        public static List<string> GetPrinterList() => PrinterSettings.InstalledPrinters.Cast<string>().ToList();
    }
}
