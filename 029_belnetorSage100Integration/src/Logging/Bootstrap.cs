/*
 * Configures NLog once per process. It loads abaNLog.config from the assembly's directory when
 * that file exists. Otherwise it adds a SageLoggerTarget that receives every event from Debug
 * upward for all loggers.
 */
using System.IO;
using System.Reflection;
using NLog;
using NLog.Config;

namespace belnetor.Sage100.Integration.Logging
{
    public static class Bootstrap
    {
        private static bool _loggerBootstraped;

        public static void BoostrapLogger()
        {
            const string NLogConfigFile = "abaNLog.config";

            if (_loggerBootstraped)
                return;

            var currentDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            if (File.Exists(Path.Combine(currentDir, NLogConfigFile)))
            {
                var xmConfig = new XmlLoggingConfiguration(Path.Combine(currentDir, NLogConfigFile), true);
                // Assigning the file-based configuration replaces whatever configuration was set
                // before.
                LogManager.Configuration = xmConfig;
            }
            else
            {
                var sageLogger = new SageLoggerTarget { Name = "SageLogger" };

                // The fallback adds to an existing configuration instead of replacing it, and
                // creates an empty one only when none is set.
                if (LogManager.Configuration == null)
                    LogManager.Configuration = new LoggingConfiguration();

                LogManager.Configuration.AddTarget("SageLogger", sageLogger);
                sageLogger.Layout = "${message}";

                var rule = new LoggingRule("*", LogLevel.Debug, sageLogger);
                LogManager.Configuration.LoggingRules.Add(rule);

                // Existing loggers are reconfigured so that loggers created before this call also
                // reach the new target.
                LogManager.ReconfigExistingLoggers();
            }

            // The flag is set on both paths, so later calls do nothing even if the file appears
            // afterwards.
            _loggerBootstraped = true;
        }
    }
}
