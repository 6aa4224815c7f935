using System;
namespace belnetor.Sage100.Wawi.Etikettierung
{
	#region  Protokollierung
	/// <summary>
	/// Stellt Methoden für eine einheitliche TraceLogger-Protokollierung zur Verfügung.
	/// </summary>
	internal static class TraceLogger
	{
		#region  Variables/Properties

		private static readonly object LockObject = new object();
		private static Renlarex.Core.Logging.ILogger _logger;

		/// <summary>
		/// Liefert den Logger.
		/// </summary>
		internal static Renlarex.Core.Logging.ILogger Logger
		{
			get
			{
				lock (LockObject)
				{
					// Created lazily on first access rather than in a static initializer, so the
					// platform's LogManager is only asked for a logger once something is actually
					// logged. The lock makes concurrent first calls share one instance.
					return _logger ?? (_logger = Renlarex.Core.Logging.LogManager.GetLogger("belnetor.Sage100.Wawi.Etikettierung", "TraceLogger"));
				}
			}
		}

		#endregion

		#region  Methodes

		/// <summary>
		/// Protokolliert eine ausführliche Meldung.
		/// </summary>
		/// <param name="message">Protokolliert eine Meldung.</param>
		/// <param name="args">Enthält Parameter für den Meldungstext.</param>
		public static void LogVerbose(string message, params object[] args)
		{
			// Arguments are always run through string.Format, so literal braces in the message
			// must be doubled ("{{") or a FormatException is thrown, even when no arguments are
			// passed.
			Logger.Verbose(string.Format(message, args));
		}

		/// <summary>
		/// Protokolliert eine Information.
		/// </summary>
		/// <param name="message">Protokolliert eine Meldung.</param>
		/// <param name="args">Enthält Parameter für den Meldungstext.</param>
		public static void LogInformation(string message, params object[] args)
		{
			Logger.Information(string.Format(message, args));
		}

		/// <summary>
		/// Protokolliert eine Warnung.
		/// </summary>
		/// <param name="message">Protokolliert eine Meldung.</param>
		/// <param name="args">Enthält Parameter für den Meldungstext.</param>
		public static void LogWarning(string message, params object[] args)
		{
			Logger.Warning(string.Format(message, args));
		}

		/// <summary>
		/// Protokolliert eine Fehlermeldung.
		/// </summary>
		/// <param name="message">Protokolliert eine Meldung.</param>
		/// <param name="args">Enthält Parameter für den Meldungstext.</param>
		public static void LogError(string message, params object[] args)
		{
			Logger.LogError(string.Format(message, args));
		}

	   
		/// <summary>
		/// Protokolliert eine Exception. 
		/// </summary>
		/// <param name="ex">Protokolliert eine Ausnahmebedingung.</param>
		public static void LogException(Exception ex)
		{
			// The message and stack trace are joined with commas around the line break, e.g.
			// "Timeout,\r\n,   at ...".
			Logger.Error(string.Format("{0},{1},{2}", ex.Message, Environment.NewLine, ex.StackTrace));
		}


		/// <summary>
		/// The start value is handed on unchanged to the platform's LogTime, which does the timing
		/// calculation.
		/// </summary>
		public static void LogTime(string measurement, long start)
		{
			Logger.LogTime(measurement, start);
		}
		#endregion
	}
	#endregion
}
