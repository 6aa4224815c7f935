/*
 * Handles a real-time data library call by function name and, for
 * "SecurityLicenseEditVerpackVerordnung", runs a license edit for the VerpackVerordnung app.
 * Execute maps the name to a SecurityApps value. The one-argument LicenseEdit picks the app name
 * and client-check flag for it. The three-argument LicenseEdit passes them with Mandant to the
 * integration Security.LicenseEdit call and turns any collected state entries into an exception.
 * Errors are logged, rethrown upward and finally returned by Execute as a message string.
 */
using System;
using static belnetor.Sage100.Wawi.VerpackVerordnung.Constants.Lizenzierung;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.LibraryInterface;
using Renlarex.Shared.RealTimeData.LibraryInterface.AppLibUsecases;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.RealTimeData
{
	public class AppLibraryCallSecurity : AppLibraryExecuteBase
	{
		#region ExecuteBase
		/// <summary>
		/// Returns an empty string on success and for any function name without a case, and the
		/// exception message on failure, so no exception leaves this method.
		/// </summary>
		protected override string Execute()
		{
			try
			{
				switch (FunctionName)
				{
					case "SecurityLicenseEditVerpackVerordnung":
						LicenseEdit(SecurityApps.VerpackVerordnung);
						break;
				}

				return string.Empty;
			}
			catch (Exception ex)
			{
				return ex.Message;
			}
		}
		#endregion ExecuteBase

		#region private

		private void LicenseEdit(SecurityApps securityAppId)
		{
			var appNames = "";
			// These defaults apply to any app without a case below: an empty name with client
			// check on.
			var securityClientCheck = true;

			try
			{
				switch (securityAppId)
				{
					case SecurityApps.VerpackVerordnung:
						appNames = "Verpackungsverordnung";
						securityClientCheck = false;
						break;
				}

				LicenseEdit(securityAppId, appNames, securityClientCheck);

			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);

				// Rethrowing after logging lets Execute turn the same exception into its return
				// message.
				throw;
			}
		}

		private void LicenseEdit(SecurityApps securityAppId, string appNames, bool securityClientCheck)
		{
			try
			{
				var AppState = new ApplicationStateInfo();

                belnetor.Sage100.Integration.Security.LicenseEdit(Mandant, (short)securityAppId, appNames, (short)SecuritySource.System, securityClientCheck, false, "", AppState);
				
				// Any entry left in the state object after the call counts as a configuration
				// error, and its summary becomes the exception message.
				if (AppState.Count > 0)
					throw new OfficeLineException((int)RealTimeDataErrorConstants.SecurityConfigurationError, AppState.GetDescriptionSummary());
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);

				throw;
			}
		}
		#endregion private
	}
}
