/*
 * An NLog target that passes each event on to a Renlarex.Core.Logging logger. Write renders the
 * event with the target's Layout and calls the logger method that matches the NLog level name,
 * passing the NLog logger name along.
 */
using NLog;
using NLog.Config;
using NLog.Targets;
using Renlarex.Core.Logging;

namespace belnetor.Sage100.Integration.Logging
{
    /// <summary>
    /// This name lets NLog configuration files refer to the target by type.
    /// </summary>
    [Target("SageLoggerTarget")]
    public class SageLoggerTarget : TargetWithLayout
    {
        private const string LogLevelFatal = "Fatal";
        private const string LogLevelError = "Error";
        private const string LogLevelWarn = "Warn";
        private const string LogLevelInfo = "Info";
        private const string LogLevelDebug = "Debug";
        private const string LogLevelTrace = "Trace";
        private readonly Renlarex.Core.Logging.ILogger _sagelogger;

        public SageLoggerTarget()
        {
            // Every event is written under the "belnetor" group; the original NLog logger name is
            // passed along with each call.
            _sagelogger = Renlarex.Core.Logging.LogManager.GetLogger("belnetor", "");
        }

        protected override void Write(NLog.LogEventInfo logEvent)
        {
            Log2Sage(logEvent);
        }

        private void Log2Sage(NLog.LogEventInfo logEvent)
        {
            // The Layout comes from whoever creates the target; Bootstrap sets it to ${message}.
            string renderLogEvent = Layout.Render(logEvent);

            // Level names are compared as strings: Debug and Trace both go to Verbose, Info to
            // Information, Warn to Warning, Error to Error and Fatal to Critical. An event whose
            // level matches none of these produces no output.
            switch (logEvent.Level.Name)
            {
                case LogLevelDebug:
                    _sagelogger.Verbose(renderLogEvent, logEvent.LoggerName);
                    break;
                case LogLevelError:
                    _sagelogger.Error(renderLogEvent, logEvent.LoggerName);
                    break;
                case LogLevelFatal:
                    _sagelogger.Critical(renderLogEvent, logEvent.LoggerName);
                    break;
                case LogLevelInfo:
                    _sagelogger.Information(renderLogEvent, logEvent.LoggerName);
                    break;
                case LogLevelTrace:
                    _sagelogger.Verbose(renderLogEvent, logEvent.LoggerName);
                    break;
                case LogLevelWarn:
                    _sagelogger.Warning(renderLogEvent, logEvent.LoggerName);
                    break;
            }

        }
    }
}
