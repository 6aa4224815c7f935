// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Inventur.GarritixContextBeforeInventurUebernahme: the context before a count list is taken over into stock (its count list id and the inventory engine, whose Errors take the refusal).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.Inventur
{
    public class GarritixContextBeforeInventurUebernahme : GarritixContextEngine2
    {
        public GarritixContextBeforeInventurUebernahme(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, int zaehlisteId, LagerEngine.Inventur inventur) : base(mandant, listId) { ZaehlisteId = zaehlisteId; Inventur = inventur; }

        public int ZaehlisteId { get; }
        public LagerEngine.Inventur Inventur { get; }
    }
}
