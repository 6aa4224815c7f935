using belnetor.OfficeLine.Integration;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Engine;

namespace belnetor.OfficeLine.Integration.Paletten
{
    /// <summary>
    /// Creates the pallet behaviour for a tracking event and its action code (implemented by the pallet
    /// module's BehaviourConfigurationDataProvider, which PalettenIntegrationFactory creates by name).
    /// </summary>
    public interface IBehaviourConfigurationDataProvider
    {
        BehaviorConfiguration Create(Mandant man, TrackingEventType eventType, string actionKennzeichen, ApplicationStateInfo errors, string actionKennzeichenZiel);
    }
}
