/*
 * Shared string constants for printing, including the name prefixes for temporary tables and print
 * data sources.
 */
namespace belnetor.Sage100.Integration.Print
{
    public class PrintConstants
    {
        public const string PdfXChange = "PDF-XChange";

        public const string DataSourcesPraefixTempTable = "t";
        public const string DataSourcesPraefixPrintDataSource = "dts";
    }
}
