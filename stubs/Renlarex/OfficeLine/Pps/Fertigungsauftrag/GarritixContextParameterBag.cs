// Stand-in for the Renlarex host: the GARRITIX context of the production-order engine that hands the order and its
// flags in a parameter bag (Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextParameterBag: "FABeleg",
// "CancelEinlasten" ...), as the feedback engine's context of the same name (188) does.
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class GarritixContextParameterBag : GarritixContextEngine
    {
        public GarritixContextParameterBag(ParameterBag bag)
        {
            Bag = bag ?? throw new ArgumentNullException(nameof(bag));
        }

        public GarritixContextParameterBag(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, ParameterBag bag) : base(mandant, listId)
        {
            Bag = bag ?? throw new ArgumentNullException(nameof(bag));
        }

        public ParameterBag Bag { get; }
    }
}
