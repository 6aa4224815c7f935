// Stand-in for the Renlarex host: the server's configuration service (Renlarex.Core.ServerEnvironment.ConfigurationService).
namespace Renlarex.Core.ServerEnvironment
{
    public static class ConfigurationService
    {
        public static object ConfigurationAccess { get; } = new ConfigurationAccess();

        /// <summary>The common settings (078 reads the debug mode through the service).</summary>
        public static class CommonSettings
        {
            public static bool IsDebugMode => Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode;
        }
    }
}
