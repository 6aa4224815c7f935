/*
 * Print routines for MDE and Abf documents, built on the report engine. PrintMdeBeleg builds a
 * fixed parameter set and resolves the report and the printer with fallbacks. PrintAbfBeleg sends
 * an Abf document through the standard print process, using printers looked up from the
 * workstation and the MDE user through PrintHelper. PrintTransporteinheitProtokoll finds the
 * address of the last storage location used and prints a storage booking protocol. IsPalInPal
 * reports whether a shipping unit contains child pallets.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Data;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using belnetor.Shared.Data;
using System;
using System.Drawing.Printing;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Integration.Print;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Inventur;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Mde.Print
{
    public static class BelegPrintFunctions
    {

        public static bool PrintMdeBeleg(Mandant man, belnetor.Mde.MdeBeleg mdeBeleg, string printer, bool protokolldruck, bool preview)
        {
            // The three rp parameters identify the MDE document to the report; the remaining
            // entries are fixed layout and rendering values, all passed as strings whatever their
            // declared type.
            NamedParameters parameters = new NamedParameters
            {
                new NamedParameter { Name = "rpMdeBelID", DataType = DataTypeSimple.String, Value = mdeBeleg.MdeBelID.ToString() },
                new NamedParameter { Name = "rpSessionID", DataType = DataTypeSimple.Int16, Value = mdeBeleg.SessionID.ToString() },
                new NamedParameter { Name = "rpMachineID", DataType = DataTypeSimple.String, Value = mdeBeleg.MachineID },
                new NamedParameter { Name = "$LeftMargin", DataType = DataTypeSimple.Double, Value = "1.016" },
                new NamedParameter { Name = "$RightMargin", DataType = DataTypeSimple.Double, Value = "1.016" },
                new NamedParameter { Name = "$TopMargin", DataType = DataTypeSimple.Double, Value = "1.016" },
                new NamedParameter { Name = "$BottomMargin", DataType = DataTypeSimple.Double, Value = "0.889" },
                new NamedParameter { Name = "$PrintArt", DataType = DataTypeSimple.Int16, Value = "2" },
                new NamedParameter { Name = "$Hwnd", DataType = DataTypeSimple.String, Value = "264306"},
                new NamedParameter { Name = "$ReportTypeName", DataType = DataTypeSimple.String, Value = "Correspondence"},
                new NamedParameter { Name = "DeviceCapsDpi", DataType = DataTypeSimple.Int16, Value = "96"},
                new NamedParameter { Name = "GraphicsDpi", DataType = DataTypeSimple.Int16, Value = "96"},
                new NamedParameter { Name = "GraphicsRichTextDpi", DataType = DataTypeSimple.Int16, Value = "96"},
                new NamedParameter { Name = "$UseBackgroundPictures", DataType = DataTypeSimple.Int16, Value = "0"},
                new NamedParameter { Name = "NoSelection", DataType = DataTypeSimple.Boolean, Value = "true"},
            };
            // An unknown MDE document type stops the print with an exception instead of printing
            // with defaults.
            var mdeBelegart = belnetor.Mde.MdeBelegartData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeBeleg.MdeBelegkennzeichen, true, "abaMdeBelegarten") ??
                              throw new OfficeLineException("MDE-Belegart " + mdeBeleg.MdeBelegkennzeichen + " nicht gefunden.");
            // A protocol print uses the protocol report and a normal print uses the document
            // report; if the chosen name is empty, the fixed default report below is used.
            var report = protokolldruck ? mdeBelegart.BerichtMdeProtokoll : mdeBelegart.BerichtMdebeleg;
            if (string.IsNullOrWhiteSpace(report))
                report = "rptMdeBeleg.100000023.MDE";
            // The printer is only resolved when the caller passed none. The MDE user is looked up
            // first, then the workstation's and the user's printer settings.
            if (string.IsNullOrWhiteSpace(printer))
            {
                //Printer muss unter arbeitsplatz in Mandantendatenbank eingerichtet werden
                var mdeUser = belnetor.Mde.MdeUserData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeBeleg.MdeErfasser, false);
                if (mdeUser != null)
                {
                    var arbeitsplatz = belnetor.Mde.MdeArbeitsplatzData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, mdeBeleg.Arbeitsplatz, false);
                    // These checks are separate ifs, so when a type has several flags set, the
                    // last matching one decides. For example, a type flagged both IstVKBeleg and
                    // IstLagerbewegung ends with the Lager printer.
                    if (mdeBelegart.IstEKBeleg)
                        printer = PrintHelper.GetDrucker(mdeUser, arbeitsplatz, belnetor.Mde.Druckbereich.Einkauf);
                    if (mdeBelegart.IstVKBeleg)
                        printer = PrintHelper.GetDrucker(mdeUser, arbeitsplatz, belnetor.Mde.Druckbereich.Verkauf);
                    if (mdeBelegart.IstVersandVK)
                        printer = PrintHelper.GetDrucker(mdeUser, arbeitsplatz, belnetor.Mde.Druckbereich.Verkauf);
                    if (mdeBelegart.IstPPS)
                        printer = PrintHelper.GetDrucker(mdeUser, arbeitsplatz, belnetor.Mde.Druckbereich.Pps);
                    if (mdeBelegart.IstLagerbewegung || mdeBelegart.IstLagerumbuchung || mdeBelegart.IstInventur)
                        printer = PrintHelper.GetDrucker(mdeUser, arbeitsplatz, belnetor.Mde.Druckbereich.Lager);
                }
                // Still no printer after the user and workstation lookups, so the system default
                // printer of a new PrintDocument is used.
                if (string.IsNullOrWhiteSpace(printer))
                {
                    var printDoc = new PrintDocument();
                    printer = printDoc.PrinterSettings.PrinterName;
                }
            }
            var printEngine = new PrintEngine();
            // Prints one copy and returns the result of PrintReport.
            return printEngine.PrintReport(man, new DruckConfig { Report = report, Printer = printer, Preview = preview, Quantity = 1 }, parameters, "Abf");
        }

        /// <summary>
        /// AbfDruck
        /// </summary>
        public static void PrintAbfBeleg(Mandant man, Beleg abfBeleg, string mdeErfasser, string arbeitsplatz, DruckConfigLager druckConfigLager = null)
        {
            // Starts from a default configuration; it is replaced only when a non-empty EK or VK
            // printer is found, and then that printer fills all three printer slots.
            var druck = new DruckConfig();
            if (druckConfigLager == null)
                druckConfigLager = new DruckConfigLager();
            var mdeUser = belnetor.Mde.MdeUserData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mdeErfasser, false);
            // Without an MDE user, both configurations keep the printers they already had.
            if (mdeUser != null)
            {
                var belnetorArbeitsplatz = belnetor.Mde.MdeArbeitsplatzData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, arbeitsplatz, false);
                if (abfBeleg.Erfassungsart == Erfassungsart.Einkauf)
                {
                    var printer = PrintHelper.GetDrucker(mdeUser, belnetorArbeitsplatz, belnetor.Mde.Druckbereich.Einkauf);
                    if (!string.IsNullOrWhiteSpace(printer))
                        druck = new DruckConfig { Printer = printer, Printer2 = printer, Printer3 = printer };
                }
                if (abfBeleg.Erfassungsart == Erfassungsart.Verkauf)
                {
                    var printer = PrintHelper.GetDrucker(mdeUser, belnetorArbeitsplatz, belnetor.Mde.Druckbereich.Verkauf);
                    if (!string.IsNullOrWhiteSpace(printer))
                        druck = new DruckConfig { Printer = printer, Printer2 = printer, Printer3 = printer };
                }
                // Set whenever the user exists, even to null or an empty value, so it overrides
                // any printer in the druckConfigLager the caller passed in.
                druckConfigLager.Printer = PrintHelper.GetDrucker(mdeUser, belnetorArbeitsplatz, belnetor.Mde.Druckbereich.Lager);
            }
            // Language and asynchronous printing are set in every case, whether or not printers
            // were found.
            druck.Language = abfBeleg.Sprache;
            druck.PrintAsynch = true;
            druckConfigLager.Language = abfBeleg.Sprache;
            druckConfigLager.PrintAsynch = true;
            belnetor.Sage100.Integration.Telrirel.PrintEngine.PrintDruckProzessStandard(man, abfBeleg.Handle, abfBeleg.Erfassungsart, abfBeleg.Kennzeichen, abfBeleg.Formularvariante,
                mdeErfasser, true, druck, druckConfigLager);
        }

        /// <summary>
        /// Prints nothing, and returns silently, when no storage location, no address ID or no
        /// address record can be found.
        /// </summary>
        public static void PrintTransporteinheitProtokoll(Mandant man, belnetor.Mde.MdeBeleg mdeBeleg)
        {
            //Adresse suchen
            var lpId = 0;
            //ID vom letzten Lagerplatz suchen, von wo das Material weg gebucht wurde
            for (var index = mdeBeleg.Positionen.Count - 1; index >= 0; index--)
            {
                var pos = mdeBeleg.Positionen[index];
                lpId = pos.LagerPlatzID > 0 ? pos.LagerPlatzID : pos.HerkunftsLPKennung ?? 0;
                if (lpId > 0)
                    break;
            }

            if (lpId == 0)
                return;

            var adrId = LagerData.GetAdresse(man, lpId);

            if (adrId == 0)
                return;

            var adrItem = man.MainDevice.Entities.Adressen.GetItem(adrId, man.Id);

            if (adrItem == null)
                return;

            // The address is formatted by the company's address formatter and passed to the report
            // as text.
            var adressFormated = man.AdressManager.AdressFormatter.Format(adrItem);

            NamedParameters parameters = new NamedParameters
            {
                new NamedParameter { Name = "rpTransporteinheit", DataType = DataTypeSimple.String, Value = mdeBeleg.MdeBelID.ToString() },
                new NamedParameter { Name = "rpAdresse", DataType = DataTypeSimple.String, Value = adressFormated },
                new NamedParameter { Name = "NoSelection", DataType = DataTypeSimple.String, Value = true.ToString() }
            };

            var printEngine = new PrintEngine();
            // Runs the standard storage booking protocol process with the MDE document type key
            // and the Lagerprotokoll report type.
            printEngine.PrintDruckProzessStandard(man, DruckProcessTyp.ProzessLagerbuchungsprotokoll, mdeBeleg.MdeBelegkennzeichen, string.Empty, mdeBeleg.MdeErfasser,
                parameters, BerichtTyp.Lagerprotokoll, true, null, null);
        }

        /// <summary>
        /// Returns true when at least one pallet row of the company names this shipping unit and
        /// document year as its parent, that is, when the unit holds nested pallets.
        /// </summary>
        public static bool IsPalInPal(Mandant man, long versandeinheit, short belegjahr)
        {
            // The readuncommitted hint lets the count run without waiting on locks, so it may
            // include rows that are not yet committed.
            var sql = "select count(Versandeinheit) " +
                      "from abaPaletten with (readuncommitted) " +
                      "where " +
                      "  Mandant = @Mandant " +
                      "and VaterVersandeinheit = @Versandeinheit " +
                      "and VaterBelegjahr = @BelegJahr";
            var anzPosten = man.MainDevice.ExecuteScalar<int>(sql, new {Mandant = man.Id, Versandeinheit = versandeinheit, BelegJahr = belegjahr});
            return anzPosten > 0;
        }
    }
}
