// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Inventur.GarritixContextAfterInventurUebernahme: the context after a count list was taken over into stock (its count list id).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.Inventur
{
    public class GarritixContextAfterInventurUebernahme : GarritixContextEngine2
    {
        public GarritixContextAfterInventurUebernahme(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, int zaehlisteId) : base(mandant, listId) { ZaehlisteId = zaehlisteId; }

        public int ZaehlisteId { get; }
    }
}
