// Stand-in for the Renlarex host: the server's configuration service (Renlarex.Core.ServerEnvironment.ConfigurationService).
namespace Renlarex.Core.ServerEnvironment
{
    public static class ConfigurationService
    {
        public static object ConfigurationAccess { get; } = new ConfigurationAccess();
    }
}
