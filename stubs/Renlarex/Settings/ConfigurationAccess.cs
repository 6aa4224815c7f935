// Stand-in for the Renlarex host: per-user / machine configuration and common settings
// (Renlarex.Settings.OfficeLine.ConfigurationService). Values live in memory; the file named by
// RENLAREX_USERCONFIG (lines "Section\Key=Value", Section may be empty) is read at first use.
using System;
using System.Collections.Generic;
using System.IO;

namespace Renlarex.Settings.OfficeLine.ConfigurationService
{
    public class ConfigurationStore
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        private static string Key(string section, string key) => (section ?? string.Empty) + "\\" + key;

        public object QueryValue(string section, string key, object defaultValue) => _values.TryGetValue(Key(section, key), out var v) ? v : defaultValue;
        public object QueryValue(string section, string key, object defaultValue, string application) => QueryValue(section, key, defaultValue);
        public string QueryValueString(string section, string key, string defaultValue = "") => Convert.ToString(QueryValue(section, key, defaultValue));
        public void SetValue(string section, string key, object value) => _values[Key(section, key)] = value;

        /// <summary>Reads "Section\Key=Value" lines.</summary>
        public void Load(string file)
        {
            foreach (var line in File.ReadAllLines(file))
            {
                int eq = line.IndexOf('=');
                if (eq <= 0 || line.TrimStart().StartsWith("#")) continue;
                var name = line.Substring(0, eq).Trim();
                int bs = name.LastIndexOf('\\');
                SetValue(bs < 0 ? string.Empty : name.Substring(0, bs), bs < 0 ? name : name.Substring(bs + 1), line.Substring(eq + 1).Trim());
            }
        }

        // the forms with an application (registry place) that 015 calls; like QueryValue the store has one place for all
        public string QueryValueString(string section, string key, string defaultValue, string application) => QueryValueString(section, key, defaultValue);
        public void SetValue(string section, string key, object value, string application) => SetValue(section, key, value);

        /// <summary>The names of the values in <paramref name="section"/>.</summary>
        public string[] EnumValue(string section, string application)
        {
            var prefix = Key(section, string.Empty);
            var names = new List<string>();
            foreach (var k in _values.Keys)
                if (k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) && k.IndexOf('\\', prefix.Length) < 0) names.Add(k.Substring(prefix.Length));
            return names.ToArray();
        }
    }

    public static class ConfigurationAccess
    {
        private static ConfigurationStore _user;
        public static ConfigurationStore CurrentUserConfig
        {
            get
            {
                if (_user == null)
                {
                    _user = new ConfigurationStore();
                    var file = Environment.GetEnvironmentVariable("RENLAREX_USERCONFIG");
                    if (!string.IsNullOrEmpty(file) && File.Exists(file)) _user.Load(file);
                }
                return _user;
            }
        }
        public static ConfigurationStore LocalMachineConfig { get; } = new ConfigurationStore();
        public static ConfigurationStore RemoteRegistry { get; } = new ConfigurationStore();
    }

    public static class CommonSettings
    {
        public static bool IsDebugMode => Environment.GetEnvironmentVariable("RENLAREX_DEBUG") == "1";
        public static bool IsDebugDll => IsDebugMode;
        // the names of the DLLs being debugged (RENLAREX_DEBUGDLL), empty when none
        public static string DebugDll => Environment.GetEnvironmentVariable("RENLAREX_DEBUGDLL") ?? "";
    }
}
