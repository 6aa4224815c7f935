// Stand-in for the Renlarex host: helper methods of the merchandise management (Renlarex.OfficeLine.Engine.WawiMethods,
// reached as Mandant.WawiMethods). Document numbers are shown as the document engine shows them (Beleg.BelegnummerFormatiert).
using System.Globalization;

namespace Renlarex.OfficeLine.Engine
{
    public class WawiMethods
    {
        private readonly Mandant _man;

        public WawiMethods(Mandant man) { _man = man; }

        public string FormatBelegnummer(ref short belegjahr, ref int belegnummer) => belegnummer.ToString(CultureInfo.InvariantCulture);
    }
}
