// Stand-in for the Renlarex host: the GARRITIX context after a sales order was turned into a purchase document
// (Renlarex.OfficeLine.Wawi.Utilities.GarritixContextAfterVK2EKTransform): the new purchase document and its source.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace Renlarex.OfficeLine.Wawi.Utilities
{
    public class GarritixContextAfterVK2EKTransform : GarritixContextEngine
    {
        public GarritixContextAfterVK2EKTransform(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg, Beleg quellbeleg) : base(mandant, listId)
        {
            Beleg = beleg;
            Quellbeleg = quellbeleg;
        }

        /// <summary>The purchase document.</summary>
        public Beleg Beleg { get; }
        /// <summary>The sales order it was made from.</summary>
        public Beleg Quellbeleg { get; }
    }
}
