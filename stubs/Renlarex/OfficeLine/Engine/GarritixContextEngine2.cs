// Stand-in for the Renlarex host: GARRITIX context of the data service (proxy) engine (Renlarex.OfficeLine.Engine.GarritixContextEngine2).
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Engine
{
    public class GarritixContextEngine2 : GarritixContextEngine
    {
        public GarritixContextEngine2(Mandant mandant, GarritixDefinitionManager.GarritixListId listId) : base(mandant, listId) { }
        /// <summary>A context whose list and company are set when it is fired (087's batch container proxy).</summary>
        protected GarritixContextEngine2() { }
    }
}
