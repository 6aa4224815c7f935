// The folder's string resources: the first commit uses Properties.Resources.X with no designer and no .resx; the texts
// are written from the key names (German, as the rest of the folder's messages).
namespace belnetor.OfficeLine.Integration.Print.Properties
{
    internal static class Resources
    {
        internal static string TraceLogPrintInitTables => "Drucktabelle {0} wird initialisiert.";
        internal static string TraceLogPrintExecuteCommand => "Druckbefehl wird ausgeführt: {0}";
        internal static string TraceLogPrintTablesForInfodruck => "Drucktabelle {0} wird für den Infodruck übernommen.";
    }
}
