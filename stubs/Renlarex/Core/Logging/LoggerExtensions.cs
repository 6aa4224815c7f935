// Stand-in for the Renlarex host: LogError on the host logger (Renlarex.Core.Logging), an error entry as ILogger.Error.
namespace Renlarex.Core.Logging
{
    public static class LoggerExtensions
    {
        public static void LogError(this ILogger logger, string message, params object[] args) => logger.Error(message, args);
    }
}
