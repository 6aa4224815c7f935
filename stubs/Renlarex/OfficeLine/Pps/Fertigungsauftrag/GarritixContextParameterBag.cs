// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextParameterBag: the GARRITIX
// context of a production-order call that hands its objects over in a parameter bag (156: the order under "FABeleg").
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class GarritixContextParameterBag : GarritixContextEngine
    {
        public GarritixContextParameterBag(Mandant mandant, GarritixDefinitionManager.GarritixListId listId) : base(mandant, listId)
        {
        }

        public ParameterBag Bag { get; } = new ParameterBag();
    }
}
