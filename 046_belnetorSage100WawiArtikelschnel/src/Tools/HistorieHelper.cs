using System.Threading;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Artikelschnellerfassung.Tools
{
    /// <summary>
    /// The session number of a history (a given one is kept, 0 gets a new one) and the company properties of the quick
    /// article entry: months of history (default 12), take the price over, how a sales quantity is entered.
    /// </summary>
    public static class HistorieHelper
    {
        public const int PropAnzahlMonate = 250201201;
        public const int PropUebernahmeEinzelpreis = 250201202;
        public const int PropErweiterungenMengeVKPosition = 250201203;

        private static int _next = System.Environment.TickCount & 0xFFFFF;

        public static int GetConnId(int connId) => connId != 0 ? connId : Interlocked.Increment(ref _next);

        public static int GetManPropAnzahlMonate(Mandant man) => ConversionHelper.ToInt32(man.PropertyManager.GetValue(PropAnzahlMonate) ?? 12);

        public static bool GetManPropUebernahmeEinzelpreis(Mandant man) => ConversionHelper.ToBoolean(man.PropertyManager.GetValue(PropUebernahmeEinzelpreis) ?? 0);

        public static int GetManPropErweiterungenMengeVKPosition(Mandant man) => ConversionHelper.ToInt32(man.PropertyManager.GetValue(PropErweiterungenMengeVKPosition) ?? 0);
    }
}
