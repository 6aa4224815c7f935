// Stand-in for the Renlarex host: the GARRITIX context of the stock movement data service (proxy) when it decides which
// fields of a stock booking are read-only, hidden or disabled: comma-separated lists the handlers extend
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class GarritixContextLagerbuchungProxyEnable : GarritixContextEngine
    {
        public GarritixContextLagerbuchungProxyEnable(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, LagerplatzBuchung lagerplatzbuchung) : base(mandant, listId)
        {
            Lagerplatzbuchung = lagerplatzbuchung;
        }

        public LagerplatzBuchung Lagerplatzbuchung { get; }
        public string ReadOnlyFieldList { get; set; } = string.Empty;
        public string HiddenFieldList { get; set; } = string.Empty;
        public string DisabledFieldList { get; set; } = string.Empty;
    }
}
