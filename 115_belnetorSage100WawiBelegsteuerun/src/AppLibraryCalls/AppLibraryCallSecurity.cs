/*
 * Runs license operations of the Security engine for the current Mandant, chosen by function name,
 * and reports problems through the trace log. Each license method collects messages in an
 * ApplicationStateInfo, joins them, logs and throws them, then catches and logs that exception
 * itself.
 */
namespace belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData.AppLibraryCalls
{
	using System;
	using Renlarex.Core.Data;
	using Renlarex.OfficeLine.Engine;
	using Renlarex.OfficeLine.Shared;

	using belnetor.Sage100.Integration.Logging;
	using belnetor.Sage100.Integration;

	/// <summary>
	/// AppLibraryCall der Security 
	/// </summary>
	public class AppLibraryCallSecurity : AppLibraryExecuteBase
	{
		/// <summary>
		/// Ausführung des Libraryaufrufes
		/// </summary>
		/// <returns></returns>
		protected override string Execute()
		{
			TraceLog.LogVerbose("AppLibraryCallSecurity.Execute BEGIN");
			try
			{
				// Unrecognized function names match no case and return an empty string.
				switch (FunctionName)
				{
					case "SecurityLicenseEdit": LicenseEdit(Mandant); break;
					case "SecurityLicenseIsValid": LicenseIsValid(Mandant); break;
				};
				return string.Empty;
			}
			catch (Exception ex)
			{
				// The exception message becomes the call's return value.
				return ex.Message;
			}
		}

		/// <summary>
		/// LogLic setzen
		/// </summary>
		/// <param name="mandant"></param>
		private void LicenseEdit(Mandant mandant)
		{
			TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseEdit BEGIN");
			try
			{
				var info = new ApplicationStateInfo();
				Security.LicenseEdit(mandant, (short)73, "Erweiterte Belegsteuerung", (short)1, false, false, info);

				// Any entry in info signals a problem; all descriptions are joined, one per line.
				if (info.Count > 0)
				{
					var msg = string.Empty;
					info.ForEach(p => { msg += p.Description + "\n"; });
					TraceLog.LogError(msg);
					throw new Exception(msg);
				};
			}
			catch (Exception ex) { TraceLog.LogException(ex); };
		}

		/// <summary>
		/// LogLic ermitteln
		/// </summary>
		/// <param name="mandant"></param>
		private void LicenseIsValid(Mandant mandant)
		{
			TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseIsValid BEGIN");
			try
			{
				var info = new ApplicationStateInfo();
				Security.LicValid(mandant, (short)73, "Erweiterte Belegsteuerung", (short)1, false, false, false, info);

				if (info.Count > 0)
				{
					// This flag is set before the throw, so the macro sees the cancellation even
					// though the catch below only logs the exception.
					MacroTempVars["_Canceled"] = true;
					var msg = string.Empty;
					info.ForEach(p => { msg += p.Description + "\n"; });
					TraceLog.LogError(msg);
					throw new Exception(msg);
				};
			}
			catch (Exception ex) { TraceLog.LogException(ex); };
		}
	}
}
