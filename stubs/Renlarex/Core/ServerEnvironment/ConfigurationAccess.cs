// Stand-in for the Renlarex host: the server configuration (Renlarex.Core.ServerEnvironment.ConfigurationAccess): the remote
// registry through which services such as the blob storage are found; read from the user configuration (section
// "RemoteRegistry", keys ServerName and DefaultKey), the local machine's name when unset.
using System;

namespace Renlarex.Core.ServerEnvironment
{
    public class ConfigurationAccess
    {
        private static string Value(string key) => Renlarex.Settings.OfficeLine.ConfigurationService.ConfigurationAccess.CurrentUserConfig.QueryValue("RemoteRegistry", key, null) as string;

        public string RemoteRegistryServerName => Value("ServerName") ?? Environment.MachineName;
        public string RemoteRegistryDefaultKey => Value("DefaultKey") ?? string.Empty;
    }
}
