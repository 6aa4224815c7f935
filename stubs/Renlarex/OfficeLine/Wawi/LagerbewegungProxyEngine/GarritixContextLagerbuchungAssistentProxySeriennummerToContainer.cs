// Stand-in for the Renlarex host: the GARRITIX context of the stock assistant proxy when it copies a serial-number line into its data container
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class GarritixContextLagerbuchungAssistentProxySeriennummerToContainer : GarritixContextEngine
    {
        public GarritixContextLagerbuchungAssistentProxySeriennummerToContainer(Mandant mandant, SeriennummerPosition seriennummerPosition, DataContainer dataContainer)
            : base(mandant, GarritixDefinitionManager.GarritixListId.LagerbuchungAssistentProxySeriennummerToContainer)
        {
            SeriennummerPosition = seriennummerPosition;
            DataContainer = dataContainer;
        }

        public SeriennummerPosition SeriennummerPosition { get; }
        public DataContainer DataContainer { get; }
    }
}
