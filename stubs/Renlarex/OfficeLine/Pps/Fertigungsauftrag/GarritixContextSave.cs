// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextSave: the GARRITIX context
// of saving, deleting or restoring a production order, with the order and the parameters of the call.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class GarritixContextSave : GarritixContextEngine
    {
        public GarritixContextSave(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId)
        {
            Beleg = beleg;
        }

        public Beleg Beleg { get; }
        public ParameterBag Bag { get; } = new ParameterBag();
    }
}
