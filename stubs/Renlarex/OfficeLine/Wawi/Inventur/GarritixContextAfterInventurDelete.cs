// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Inventur.GarritixContextAfterInventurDelete: the context after a count list was deleted (its count list id).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.Inventur
{
    public class GarritixContextAfterInventurDelete : GarritixContextEngine2
    {
        public GarritixContextAfterInventurDelete(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, int zaehlisteId) : base(mandant, listId) { ZaehlisteId = zaehlisteId; }

        public int ZaehlisteId { get; }
    }
}
