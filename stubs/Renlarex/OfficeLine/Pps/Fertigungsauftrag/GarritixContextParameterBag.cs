// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextParameterBag: the GARRITIX
// context of a production-order step that hands its objects in a parameter bag (material loading: "FABeleg").
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class GarritixContextParameterBag : GarritixContextEngine
    {
        public GarritixContextParameterBag(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, ParameterBag bag) : base(mandant, listId)
        {
            Bag = bag;
        }

        public ParameterBag Bag { get; }
    }
}
