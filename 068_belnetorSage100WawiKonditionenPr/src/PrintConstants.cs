/*
 * Name of the print data source used for condition rows.
 */
namespace belnetor.Sage100.Wawi.Konditionen.Print
{
    public static class PrintConstants
    {
        public const string DataSourcePrintEngineKonditionen = "AbaPrintKonditionen";
    }
}
