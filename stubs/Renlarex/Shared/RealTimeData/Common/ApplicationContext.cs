// Stand-in for the Renlarex host: ApplicationContext (Renlarex.Shared.RealTimeData.Common).
namespace Renlarex.Shared.RealTimeData.Common
{
    public class ApplicationContext : Renlarex.Core.ServerEnvironment.ApplicationContext
    {
        /// <summary>The caller is an old (non data service) client.</summary>
        public bool IsLegacyClient { get; set; }
        /// <summary>The name of the part (screen element) the call comes from.</summary>
        public string PartContext { get; set; }
        /// <summary>The working date of the call (074: a transformation's document date).</summary>
        public System.DateTime ApplicationDate { get; set; }
        /// <summary>The name of the signed-in user (087's batch manager).</summary>
        public string CurrentUser => Mandant?.Benutzer?.Name;
    }
}
