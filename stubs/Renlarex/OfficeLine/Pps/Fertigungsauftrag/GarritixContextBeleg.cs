// Stand-in for the Renlarex host: the GARRITIX context of the production-order engine (Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextBeleg),
// handed to handlers of the FA_* lists with the production order.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class GarritixContextBeleg : GarritixContextEngine
    {
        public GarritixContextBeleg(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId) { Beleg = beleg; }

        public Beleg Beleg { get; }
    }
}
