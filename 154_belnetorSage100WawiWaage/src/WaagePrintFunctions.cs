/*
 * Prints a weighing slip for one protocol through PrintEngine and returns PrintEngine's result.
 * The method builds a fixed set of named report parameters in which only the protocol id comes
 * from the caller. If no report is given it fills in a default, then resolves the name to its app
 * designer report name. If no printer is set it picks the system default printer. The key passed
 * in is changed along the way, so after the call Bericht and Drucker hold the resolved report and
 * printer.
 */
using System.Drawing.Printing;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Print;
using belnetor.Shared.Data;
using belnetor.Waage.Core;
using Renlarex.Shared.RealTimeData.Common;
using Mandant = Renlarex.OfficeLine.Engine.Mandant;

namespace belnetor.Sage100.Wawi.Waage;

public static class WaagePrintFunctions
{
    /// <summary>
    /// preview goes straight into the print configuration; man supplies the connection and
    /// transaction for the report lookup and is handed on to PrintReport.
    /// </summary>
    public static bool PrintWiegeschein(Mandant man, WiegescheinKey wiegescheinKey, bool preview)
    {
        // Every value is given as text together with a declared simple data type, so numeric
        // values such as the margins are written as strings like "1.016".
        var parameters = new NamedParameters
        {
            new NamedParameter
            {
                // The only parameter taken from the input; all others in this list are constant.
                Name = @"rpProtokollId",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int,
                Value = wiegescheinKey.ProtokollId.ToString()
            },
            new NamedParameter
            {
                Name = @"$LeftMargin",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Double,
                Value = @"1.016"
            },
            new NamedParameter
            {
                Name = @"$RightMargin",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Double,
                Value = @"1.016"
            },
            new NamedParameter
            {
                Name = @"$TopMargin",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Double,
                Value = @"1.016"
            },
            new NamedParameter
            {
                Name = @"$BottomMargin",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Double,
                Value = @"0.889"
            },
            new NamedParameter
            {
                Name = @"$PrintArt",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int,
                Value = @"2"
            },
            new NamedParameter
            {
                Name = @"$Hwnd",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String,
                Value = @"264306"
            },
            new NamedParameter
            {
                Name = @"$ReportTypeName",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String,
                Value = @"Correspondence"
            },
            new NamedParameter
            {
                Name = @"DeviceCapsDpi",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int,
                Value = @"96"
            },
            new NamedParameter
            {
                Name = @"GraphicsDpi",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int,
                Value = @"96"
            },
            new NamedParameter
            {
                Name = @"GraphicsRichTextDpi",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int,
                Value = @"96"
            },
            new NamedParameter
            {
                Name = @"$UseBackgroundPictures",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Int,
                Value = @"0"
            },
            new NamedParameter
            {
                Name = @"NoSelection",
                DataType = Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Boolean,
                Value = @"true"
            }
        };

        #region Report + Drucker

        // Wenn kein Bericht angegeben wurde direkt die Standardvorlage holen
        if (string.IsNullOrWhiteSpace(wiegescheinKey.Bericht))
            wiegescheinKey.Bericht = @"rptWiegeschein_A4.100000023.Waage";

        // Resolves whichever report name is set, the caller's or the default, using the current
        // connection, transaction and library version, and overwrites Bericht with the result.
        wiegescheinKey.Bericht = DruckAppDesignerData.GetAppDesignerReportName(man.GlobalDevice.RealConnection(),
            man.GlobalDevice.RealTransaction(), Renlarex.OfficeLine.Shared.CommonConstants.LibraryVersion,
            wiegescheinKey.Bericht);

        // Wenn kein Drucker angegeben wurde, den Default-Drucker ermitteln
        if (string.IsNullOrWhiteSpace(wiegescheinKey.Drucker))
        {
            if (string.IsNullOrWhiteSpace(wiegescheinKey.Drucker))
            {
                // A new PrintDocument's printer settings start on the system's default printer, so
                // that printer's name becomes the one used for printing.
                var pd = new PrintDocument();
                wiegescheinKey.Drucker = pd?.PrinterSettings.PrinterName;
            }
        }

        #endregion

        var printer = new PrintEngine();

        // Quantity falls back to 1 when EtikettenAnzahl is zero or negative: 0 gives 1, 3 gives 3,
        // and the value is cast to short.
        return printer.PrintReport(man, new DruckConfig
        {
            Report = wiegescheinKey.Bericht,
            Printer = wiegescheinKey.Drucker,
            Preview = preview,
            Quantity = (short)(wiegescheinKey.EtikettenAnzahl > 0 ? wiegescheinKey.EtikettenAnzahl : 1)
        }, parameters, @"Abf");
    }
}
