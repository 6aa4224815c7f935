/*
 * Static wrapper that lazily creates one shared logger and forwards verbose, error, exception and
 * timing messages to it, formatting placeholder messages with string.Format first.
 */
using Renlarex.Core.Logging;
using System;

namespace belnetor.Sage100.Wawi.Verleihung.RealTimeData
{
	internal static class TraceLogger
	{
		private static readonly object LockObject = new object();

		private static ILogger _logger;

		internal static ILogger Logger
		{
			get
			{
				// Locking on every read keeps concurrent first calls from creating two loggers.
				lock (LockObject)
				{
					return _logger ?? (_logger = LogManager.GetLogger("belnetor.Sage100.Wawi.Verleihung.RealTimeData", "TraceLogger"));
				}
			}
		}

		public static void LogVerbose(string message, params object[] args)
		{
			// string.Format throws FormatException if the message references more arguments than
			// were passed.
			Logger.Verbose(string.Format(message, args));
		}

		public static void LogException(Exception ex)
		{
			Logger.Error($"{ex.Message},{Environment.NewLine},{ex.StackTrace}");
		}

		public static void LogTime(string measurement, long start)
		{
			Logger.LogTime(measurement, start);
		}

		public static void LogError(string message, params object[] args)
		{
			Logger.Error(string.Format(message, args));
		}
	}
}
