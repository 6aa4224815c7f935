// Stand-in for the Renlarex host: the table names of the sales/purchase document tables (Renlarex.OfficeLine.Wawi.Tools.BelegeTable).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public static class BelegeTable
    {
        private static string Side(Erfassungsart e) => e == Erfassungsart.Verkauf ? "VK" : "EK";
        public static string get_Belege(Erfassungsart e, bool mitPositionen) => "KHK" + Side(e) + "Belege" + (mitPositionen ? "Positionen" : string.Empty);
        public static string get_BelegeVorgaenge(Erfassungsart e) => "KHK" + Side(e) + "BelegeVorgaenge";
        public static string get_Belegarten(Erfassungsart e) => "KHK" + Side(e) + "Belegarten";
        // the calls of the VB code (015): the same names without get_
        public static string Belege(Erfassungsart e, bool mitPositionen = false) => get_Belege(e, mitPositionen);
        public static string BelegeVorgaenge(Erfassungsart e) => get_BelegeVorgaenge(e);
        public static string Belegarten(Erfassungsart e) => get_Belegarten(e);
        public static string BelegeZuschlaege(Erfassungsart e, bool archiv) => "KHK" + Side(e) + "BelegeZuschlaege";
        public static string get_BelegeStuecklisten(Erfassungsart e, bool mitUnterstuecklisten) => "KHK" + Side(e) + "BelegeStuecklisten";
    }
}
