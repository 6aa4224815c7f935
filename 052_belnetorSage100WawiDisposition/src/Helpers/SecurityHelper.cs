/*
 * Wraps the licence functions of the integration layer for the three disposition applications.
 * Each public method other than GetTrackConfig maps a SecurityApps value to its application name
 * and throws NotSupportedException for any other value. It then forwards the id and name with
 * SecVersionRevision. LicenseEdit only logs failures, while LicenseValid and GetLicense log and
 * rethrow. GetTrackConfig fetches and validates all three licences to build a bit mask and user
 * messages.
 */
using System;
using System.Collections.Generic;
using belnetor.Disposition;
using belnetor.OfficeLine.Wawi.abaTools;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Disposition.Helpers
{
	public static class SecurityHelper
	{
		/// <summary>
		/// Exceptions, including the NotSupportedException for an unmapped id, are caught here and
		/// only logged, not passed on to the caller.
		/// </summary>
		public static void LicenseEdit(Mandant mandant, DispoKonstanten.Security.SecurityApps softwareId)
		{
			try
			{
				var appState = new ApplicationStateInfo();
				var appName = string.Empty;

				// Aliases such as RPW_Dispo carry the value 86 and so hit the first case; Unknown
				// and any undefined number go to default.
				switch (softwareId)
				{
					case DispoKonstanten.Security.SecurityApps.ErweiterteBestelldisposition:
						appName = DispoKonstanten.Security.SecurityAppNames.ErweiterteBestelldisposition;
						break;
					case DispoKonstanten.Security.SecurityApps.ErweiterteBestelldispositionPps:
						appName = DispoKonstanten.Security.SecurityAppNames.ErweiterteBestelldispositionPps;
						break;
					case DispoKonstanten.Security.SecurityApps.DispositionRahmenvertrag:
						appName = DispoKonstanten.Security.SecurityAppNames.DispositionRahmenvertrag;
						break;
					default:
						throw new NotSupportedException($"Lizenzierung für Software-ID '{softwareId}' nicht unterstützt.");
				}
				
				Sage100.Integration.Security.LicenseEdit(mandant, (short)softwareId, appName, DispoKonstanten.Security.SecVersionRevision, true, false, appState);

				// The state object is local, so its messages are only logged; warnings are logged
				// only when no error is present.
				if (appState.Count > 0)
				{
					if (appState.NumberOfErrors > 0)
						TraceLog.LogError(appState.GetDescriptionSummary());
					else if (appState.NumberOfWarnings > 0)
						TraceLog.LogWarning(appState.GetDescriptionSummary());
				}
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
			}
		}

		/// <summary>
		/// Validation messages land in the caller's errors collection, which must not be null; they
		/// are also logged before the result is returned.
		/// </summary>
		public static bool LicenseValid(Mandant mandant, DispoKonstanten.Security.SecurityApps softwareId, bool silentValidation, ApplicationStateInfo errors)
		{
			if (errors == null)
				throw new ArgumentNullException(nameof(errors));

			try
			{
				var appName = string.Empty;
				
				switch (softwareId)
				{
					case DispoKonstanten.Security.SecurityApps.ErweiterteBestelldisposition:
						appName = DispoKonstanten.Security.SecurityAppNames.ErweiterteBestelldisposition;
						break;
					case DispoKonstanten.Security.SecurityApps.ErweiterteBestelldispositionPps:
						appName = DispoKonstanten.Security.SecurityAppNames.ErweiterteBestelldispositionPps;
						break;
					case DispoKonstanten.Security.SecurityApps.DispositionRahmenvertrag:
						appName = DispoKonstanten.Security.SecurityAppNames.DispositionRahmenvertrag;
						break;
					default:
						throw new NotSupportedException($"Lizenzierung für Software-ID '{softwareId}' nicht unterstützt.");
				}

				var result = Sage100.Integration.Security.LicValid(mandant, (short)softwareId, appName, DispoKonstanten.Security.SecVersionRevision, true, false, silentValidation, errors);

				if (errors.Count > 0)
				{
					if (errors.NumberOfErrors > 0)
						TraceLog.LogError(errors.GetDescriptionSummary());
					else if (errors.NumberOfWarnings > 0)
						TraceLog.LogWarning(errors.GetDescriptionSummary());
				}

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				throw;
			}
		}

		/// <summary>
		/// Bits set in trackConfig: 4 for the extended order disposition, 2 for its PPS variant, 8
		/// for the framework contract disposition. With the first and third valid and PPS invalid,
		/// trackConfig is 12 and tracks holds the not-licensed message for PPS. isDemo is set only
		/// by a licence that is both valid and temporary.
		/// </summary>
		public static List<TrackMessage> GetTrackConfig(Mandant man, out int trackConfig, out bool isDemo)
		{
			var tracks = new List<TrackMessage>();
			var errors = new ApplicationStateInfo();
			Semaphore s = null;
			var licErrors = new LicErrorCollection();
			trackConfig = 0;
			isDemo = false;

			// Silent validation is requested for all three licences, and their messages go into
			// one shared errors collection.
			abaLicense edois = GetLicense(man, DispoKonstanten.Security.SecurityApps.ErweiterteBestelldisposition, true, errors);
			if (VallidateLic(edois, DispoKonstanten.Security.SecurityAppNames.ErweiterteBestelldisposition, tracks, out bool isDemoLic))
			{
				isDemo |= isDemoLic;
				trackConfig |= 4; //EDO
			}

			abaLicense edoisPps = GetLicense(man, DispoKonstanten.Security.SecurityApps.ErweiterteBestelldispositionPps, true, errors);
			if (VallidateLic(edoisPps, DispoKonstanten.Security.SecurityAppNames.ErweiterteBestelldispositionPps, tracks, out isDemoLic))
			{
				isDemo |= isDemoLic;
				trackConfig |= 2; //EDO PPS
			}

			abaLicense disris = GetLicense(man, DispoKonstanten.Security.SecurityApps.DispositionRahmenvertrag, true, errors);
			if (VallidateLic(disris, DispoKonstanten.Security.SecurityAppNames.DispositionRahmenvertrag, tracks, out isDemoLic))
			{
				isDemo |= isDemoLic;
				trackConfig |= 8; //DisRis
			}

			return tracks;
		}

		/// <summary>
		/// Returns the validation result and appends user messages. A temporary licence with at
		/// most 10 days left adds a demo message whose Period is the remaining days; for example,
		/// 30 allowed minus 25 used gives 5. An invalid licence adds a not-licensed message, so one
		/// licence can add both.
		/// </summary>
		private static bool VallidateLic(abaLicense lic, string licName, List<TrackMessage> tracks, out bool isDemo)
		{
			Semaphore s = null;
			var licErrors = new LicErrorCollection();
			object semaphore = s;
			isDemo = false;
			try
			{
				var result = lic.bValidate(ref semaphore, true, ref licErrors);
				if (lic.istTemporaer)
				{
					isDemo = true;
					var days = lic.nDemoTageMax - lic.nDemoTageBenutzt;
					if (days <= 10)
						tracks.Add(new TrackMessage { Message = $"Demo Lizenz: {licName}", Period = days });
				}
				if (!result)
				{
					tracks.Add(new TrackMessage { Message = $"{licName} ist nicht lizenziert!" });
				}

				return result;
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				// bValidate may replace the semaphore through its ref argument; whatever it hands
				// back is disposed here if it is disposable, whether validation succeeded or
				// threw.
				if (semaphore is IDisposable)
					((IDisposable)semaphore).Dispose();
			}
		}

		/// <summary>
		/// Same name mapping and null check as LicenseValid, but returns the licence object itself
		/// for callers such as GetTrackConfig to validate.
		/// </summary>
		public static abaLicense GetLicense(Mandant mandant, DispoKonstanten.Security.SecurityApps softwareId, bool silentValidation, ApplicationStateInfo errors)
		{
			if (errors == null)
				throw new ArgumentNullException(nameof(errors));

			try
			{
				var appName = string.Empty;

				switch (softwareId)
				{
					case DispoKonstanten.Security.SecurityApps.ErweiterteBestelldisposition:
						appName = DispoKonstanten.Security.SecurityAppNames.ErweiterteBestelldisposition;
						break;
					case DispoKonstanten.Security.SecurityApps.ErweiterteBestelldispositionPps:
						appName = DispoKonstanten.Security.SecurityAppNames.ErweiterteBestelldispositionPps;
						break;
					case DispoKonstanten.Security.SecurityApps.DispositionRahmenvertrag:
						appName = DispoKonstanten.Security.SecurityAppNames.DispositionRahmenvertrag;
						break;
					default:
						throw new NotSupportedException($"Lizenzierung für Software-ID '{softwareId}' nicht unterstützt.");
				}

				var result = Sage100.Integration.Security.GetLicense(mandant, (short)softwareId, appName, DispoKonstanten.Security.SecVersionRevision, true, false, silentValidation, errors);
				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				throw;
			}
		}
	}
}
