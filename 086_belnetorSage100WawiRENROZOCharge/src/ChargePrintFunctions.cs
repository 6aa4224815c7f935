/*
 * Prints a batch label for one print item through PrintEngine. The method builds a fixed set of
 * named report parameters and uses the item's ID as both the lower and the upper job-ID bound, so
 * only that one print job is selected. When the item has no report or no printer, it fills in a
 * default report and the system default printer. It then hands the report, printer, preview flag
 * and label count to PrintEngine.PrintReport. Those defaults are written into the item itself, so
 * afterwards the caller sees the report and printer that were actually used.
 */
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Drawing.Printing;
using Renlarex.OfficeLine.Engine;
using belnetor.RENROZO;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Print;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen
{
    public static class ChargePrintFunctions
    {
        /// <summary>
        /// Returns whatever PrintReport returns; nothing here checks that result or catches
        /// exceptions, so failures from the engine reach the caller.
        /// </summary>
        public static bool PrintChargenEtikett(Mandant man, ChargeSerienNrDruckItem item)
        {
            //Eingabe Parameter
            NamedParameters np = new NamedParameters();

            // Von and Bis both carry item.ID, so the range covers a single job; for ID 42 both
            // values are the string "42".
            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "rpDruckJobIDVon",
                DataType = DataTypeSimple.Int32,
                Value = item.ID.ToString()
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "rpDruckJobIDBis",
                DataType = DataTypeSimple.Int32,
                Value = item.ID.ToString()
            });

            // Margins and the other engine settings below are passed as strings with a declared
            // data type; they are constants and do not depend on the item or the printer.
            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "$LeftMargin",
                DataType = DataTypeSimple.DoubleString,
                Value = "1.016"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "$RightMargin",
                DataType = DataTypeSimple.DoubleString,
                Value = "1.016"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "$TopMargin",
                DataType = DataTypeSimple.DoubleString,
                Value = "1.016"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "$BottomMargin",
                DataType = DataTypeSimple.DoubleString,
                Value = "0.889"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "$PrintArt",
                DataType = DataTypeSimple.Int32,
                Value = "2"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "$Hwnd",
                DataType = DataTypeSimple.String,
                Value = "264306"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "$ReportTypeName",
                DataType = DataTypeSimple.String,
                Value = "Correspondence"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "DeviceCapsDpi",
                DataType = DataTypeSimple.Int32,
                Value = "96"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "GraphicsDpi",
                DataType = DataTypeSimple.Int32,
                Value = "96"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "GraphicsRichTextDpi",
                DataType = DataTypeSimple.Int32,
                Value = "96"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "$UseBackgroundPictures",
                DataType = DataTypeSimple.Int32,
                Value = "0"
            });

            np.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter()
            {
                Name = "NoSelection",
                DataType = DataTypeSimple.Boolean,
                Value = "true"
            });

            // A blank or whitespace-only report name is replaced by a fixed default, and that
            // default is written back to the item.
            if (string.IsNullOrWhiteSpace(item.Bericht))
                item.Bericht = "rptEtikettProbeLabor.100000023.RVB_Etiketten";
            
            // With no printer set, a new PrintDocument supplies the printer name from its default
            // PrinterSettings, which is the system default printer; the document is disposed right
            // after the name is read.
            if (string.IsNullOrWhiteSpace(item.Drucker))
            {
                using (PrintDocument pd = new PrintDocument())
                    item.Drucker = pd?.PrinterSettings.PrinterName;
            }

            // Quantity comes straight from AnzahlEtiketten and Preview from DruckMitVorschau, so
            // the caller's item decides how many labels print and whether a preview is shown.
            PrintEngine pe = new PrintEngine();
            return pe.PrintReport(man, new DruckConfig()
            {
                Report = item.Bericht,
                Printer = item.Drucker,
                Preview = item.DruckMitVorschau,
                Quantity = item.AnzahlEtiketten
            }, np, "Abf");
        }
    }
}
