using System.Collections.Generic;
using System.Drawing.Printing;
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Print;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Mde.Freigabe.Helpers
{
    /// <summary>
    /// Printing after a release: the released MDE target documents (with the report of their MDE
    /// document type) and the ERP documents (Abf) they were released from.
    /// </summary>
    public static class PrintHelper
    {
        /// <summary>
        /// The printer for the released documents of a reference type; with useDefault the
        /// client's default printer, else blank (BelegPrintFunctions then takes the printer of the
        /// workstation or user).
        /// </summary>
        public static string GetPrinterFreigabeBeleg(Mandant man, string referenzTyp, bool useDefault)
        {
            return useDefault ? new PrintDocument().PrinterSettings.PrinterName : string.Empty;
        }

        public static void PrintFreigabeBeleg(Mandant man, List<belnetor.OfficeLine.Wawi.MDE.MdeBeleg> mdeBelege, string printer)
        {
            var keys = new List<MdeBelegKey>();
            foreach (var mdeBeleg in mdeBelege)
                keys.Add(new MdeBelegKey { SessionID = mdeBeleg.SessionId, MachineID = mdeBeleg.MachineID, MdeBelID = mdeBeleg.MdeBelID });
            PrintFreigabeBeleg(man, keys, printer);
        }

        public static void PrintFreigabeBeleg(Mandant man, List<MdeBelegKey> mdeBelegKeys, string printer)
        {
            foreach (var key in mdeBelegKeys)
            {
                var mdeBeleg = MdeBelegeData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, key.SessionID, key.MachineID, key.MdeBelID, TableMode.Standard);
                if (mdeBeleg != null)
                    BelegPrintFunctions.PrintMdeBeleg(man, mdeBeleg, printer, false, false);
            }
        }

        public static void PrintAbfBeleg(Mandant man, List<Beleg> belege, string mdeErfasser)
        {
            foreach (var beleg in belege)
                BelegPrintFunctions.PrintAbfBeleg(man, beleg, mdeErfasser, string.Empty);
        }

        public static void PrintAbfBeleg(Mandant man, List<int> belIds, Erfassungsart erfassungsart, string mdeErfasser)
        {
            var belege = new List<Beleg>();
            foreach (var belId in belIds)
            {
                var beleg = new Beleg(man, erfassungsart);
                if (beleg.Load(belId))
                    belege.Add(beleg);
            }
            PrintAbfBeleg(man, belege, mdeErfasser);
        }
    }
}
