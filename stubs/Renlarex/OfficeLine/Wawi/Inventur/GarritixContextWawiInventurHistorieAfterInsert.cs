// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Inventur.GarritixContextWawiInventurHistorieAfterInsert: the context after a count list was written to the history (its count list id).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.Inventur
{
    public class GarritixContextWawiInventurHistorieAfterInsert : GarritixContextEngine2
    {
        public GarritixContextWawiInventurHistorieAfterInsert(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, object zaehllistenId) : base(mandant, listId) { ZaehllistenId = zaehllistenId; }

        public object ZaehllistenId { get; }
    }
}
