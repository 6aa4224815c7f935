// Stand-in for the Renlarex host: the GARRITIX context of list belCustomizingTransform, which the document engine hands
// to handlers when a document is transformed (Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegTransform):
// the target document (Beleg) and the handle of its source document.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextBelegTransform : GarritixContextBeleg
    {
        public GarritixContextBelegTransform(Mandant mandant, Beleg beleg, int quellbelegHandle)
            : base(mandant, GarritixDefinitionManager.GarritixListId.belCustomizingTransform, beleg) { QuellbelegHandle = quellbelegHandle; }

        public int QuellbelegHandle { get; set; }
    }
}
