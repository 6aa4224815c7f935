// Stand-in for the Renlarex host: the GARRITIX context of the stock assistant proxy when it copies a data container back into its serial-number line
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class GarritixContextLagerbuchungAssistentProxyContainerToSeriennummer : GarritixContextEngine
    {
        public GarritixContextLagerbuchungAssistentProxyContainerToSeriennummer(Mandant mandant, SeriennummerPosition seriennummerPosition, DataContainer dataContainer)
            : base(mandant, GarritixDefinitionManager.GarritixListId.LagerbuchungAssistentProxyContainerToSeriennummer)
        {
            SeriennummerPosition = seriennummerPosition;
            DataContainer = dataContainer;
        }

        public SeriennummerPosition SeriennummerPosition { get; }
        public DataContainer DataContainer { get; }
    }
}
