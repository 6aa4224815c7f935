/*
 * Runs one named charge operation for a data service call. The incoming DataContainer is turned
 * into a charge entity for the manager's Mandant, and the switch calls the matching ChargenManager
 * method. The result is turned back into a ChargeMainDataContainer. Each branch sets transfer
 * flags, an optional focus target and the manager's errors and info messages, and the shared tail
 * turns these into representation tags and an Ok response. GetAufrufer reads the caller id only
 * for GotoCharge, and FocusCellData carries the focus target from the switch to the tag building.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper
{
	/// <summary>
	/// Contains methods to call the business logic for charge services.
	/// </summary>
	public static class ChargenHelper
	{
		#region Helperfunktionen

		/// <summary>
		/// Entry point for an execute request; it passes the request's parts to the main overload,
		/// and the explicit cast throws if request.Data is not a DataContainer.
		/// </summary>
		public static DataContainer ExecuteMethod(ChargenManager manager, DataServiceExecuteRequest request, ref string fieldNameError)
		{
			return ExecuteMethod(
				manager,
				request.MethodName,
				(DataContainer)request.Data,
				request.NamedParameters,
				ref fieldNameError);
		}

		/// <summary>
		/// Every supported branch must set chargeResult and the flags; the representation, focus
		/// and response steps after the switch are shared by all branches.
		/// </summary>
		public static DataContainer ExecuteMethod(ChargenManager manager, string methodName, DataContainer data, NamedParameters namedParameters, ref string fieldNameError)
		{
			// Variablen, die die Antwort beinflussen
			FocusCellData focusCellData = null;
			// These flags go unchanged to SetRepresentationInformation; isDirty is never changed
			// here, so it is always passed as false.
			var hasCustomValues = false;
			var hasWorkbenchValues = false;
			var isDirty = false;
			// Collects the manager's errors from the branch that ran, plus any caught exception.
			var errors = new ApplicationStateInfo();
			IList<string> infoMessageList = new List<string>();
			ChargeMainDataContainer chargeResult = null;

			try
			{
				// The field name error is cleared on every call, and nothing later in this method
				// sets it again.
				fieldNameError = string.Empty;

				// Daten-Container in Entity konvertieren
				var chargeValue = new ChargeMainDataContainer(data);
				var charge = chargeValue.FromDataContainer(manager.Mandant);

				// Bedienung durchführen
				switch (methodName)
				{
				// The id may be null when the caller parameter is missing or blank. A null result
				// from the manager is replaced by an empty ChargeMainContainer, so the conversion
				// always has an entity.
				case "GotoCharge":
					{
						// Aufrufparameter ermitteln
						var id = GetAufrufer(namedParameters);

						// Datenquelle neu initialiseren
						charge = manager.GotoCharge(charge, id, out var gotofocus) ?? new ChargeMainContainer(manager.Mandant);
						chargeResult = ChargeMainDataContainer.ToDataContainer(manager.Mandant, charge);

						// Focus-Zielfeld ermitteln
						if (!String.IsNullOrEmpty(gotofocus))
						{
							// Only the two Wareneinsatz callers map to a grid field and column,
							// compared case-insensitively. For any other id, both stay empty while
							// the focus uuid is still set.
							var gotofieldname = String.Empty;
							var gotocolumnname = String.Empty;
							if (String.Equals(id, "ChargeWareneinsatzIn", StringComparison.CurrentCultureIgnoreCase))
							{
								gotofieldname = "WareneinsatzIn";
								gotocolumnname = "WEArtikelnummer";
							}
							if (String.Equals(id, "ChargeWareneinsatzOut", StringComparison.CurrentCultureIgnoreCase))
							{
								gotofieldname = "WareneinsatzOut";
								gotocolumnname = "Artikelnummer";
							}

							// focus-Zielfeld setzen
							focusCellData = new FocusCellData
							{
								FocusFieldname = gotofieldname,
								FocusUuid = gotofocus,
								FocusColumnname = gotocolumnname
							};
						}

						// Übertragungsstatus
						hasCustomValues = true;
						// After navigation, both custom and workbench values are sent.
						hasWorkbenchValues = true;

						// Errors an die Response-Message anhängen
						if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);

						// Infomessages an die Response-Message anhängen
						if (manager.InfoMessageList.Any()) infoMessageList.AddRange(manager.InfoMessageList);

						break;
					}
				// The four status operations share the parsing of the palette and recursion
				// options and the handling of the result.
				case "ChargeUnbeprobt":
				case "ChargeFreigeben":
				case "ChargeSperren":
				case "ChargeSonderfreigabe":
					{
						string focus = null;

						// Optionale Eingabeparameter initialisieren
						var mitpaletten = false;
						var nuripalinbestand = false;
						var rekursiv = false;
						// The caller passed to the manager is always the current user, not a
						// request parameter.
						var aufrufer = manager.AppContext.CurrentUser;

						// Parameter names are matched case-insensitively through ToUpper, and the
						// first match wins. A parameter that is absent keeps the default of false.
						if (namedParameters.Any(p => p.Name.ToUpper() == "MitPaletten".ToUpper())) mitpaletten = ConversionHelper.ToBoolean(namedParameters.FirstOrDefault(p => p.Name.ToUpper() == "MitPaletten".ToUpper())?.Value);
						if (namedParameters.Any(p => p.Name.ToUpper() == "NurPalettenInBestand".ToUpper())) nuripalinbestand = ConversionHelper.ToBoolean(namedParameters.FirstOrDefault(p => p.Name.ToUpper() == "NurPalettenInBestand".ToUpper())?.Value);
						if (namedParameters.Any(p => p.Name.ToUpper() == "Rekursiv".ToUpper())) rekursiv = ConversionHelper.ToBoolean(namedParameters.FirstOrDefault(p => p.Name.ToUpper() == "Rekursiv".ToUpper())?.Value);

						// This switch handles only the two operations with extra parameters; the
						// switch below handles the other two, so each method name leads to exactly
						// one manager call.
						switch (methodName)
						{
						case "ChargeUnbeprobt":
							// ChargeUnbeproben hat keine weiteren Parameter
							break;
						case "ChargeFreigeben":
							// ChargeFreigeben hat keine weiteren Parameter
							break;
						case "ChargeSperren":
							{
								// A missing Sperrgrund stays 0, and the missing text parameters
								// stay null.
								var sperrgrund = 0;
								string sperrgrundbezeichnung = null;
								string massnahme = null;
								string kommentar = null;

								if (namedParameters.Any(p => p.Name.ToUpper() == "Sperrgrund".ToUpper())) sperrgrund = ConversionHelper.ToInt32(namedParameters.FirstOrDefault(p => p.Name.ToUpper() == "Sperrgrund".ToUpper())?.Value);
								if (namedParameters.Any(p => p.Name.ToUpper() == "SperrgrundBezeichnung".ToUpper())) sperrgrundbezeichnung = ConversionHelper.ToString(namedParameters.FirstOrDefault(p => p.Name.ToUpper() == "SperrgrundBezeichnung".ToUpper())?.Value);
								if (namedParameters.Any(p => p.Name.ToUpper() == "Massnahme".ToUpper())) massnahme = ConversionHelper.ToString(namedParameters.FirstOrDefault(p => p.Name.ToUpper() == "Massnahme".ToUpper())?.Value);
								if (namedParameters.Any(p => p.Name.ToUpper() == "Kommentar".ToUpper())) kommentar = ConversionHelper.ToString(namedParameters.FirstOrDefault(p => p.Name.ToUpper() == "Kommentar".ToUpper())?.Value);

								// A null result is again replaced by an empty container so that
								// the conversion below gets an entity.
								charge = manager.ChargeSperren(
									charge,
									sperrgrund,
									sperrgrundbezeichnung,
									massnahme,
									kommentar,
									mitpaletten,
									nuripalinbestand,
									rekursiv,
									aufrufer,
									out focus) ?? new ChargeMainContainer(manager.Mandant);
								break;
							}
						case "ChargeSonderfreigabe":
							{
								var sonderfreigabe = 0;
								string sonderfreigabebezeichnung = null;

								if (namedParameters.Any(p => p.Name.ToUpper() == "Sonderfreigabe".ToUpper())) sonderfreigabe = ConversionHelper.ToInt32(namedParameters.FirstOrDefault(p => p.Name.ToUpper() == "Sonderfreigabe".ToUpper())?.Value);
								if (namedParameters.Any(p => p.Name.ToUpper() == "SonderfreigabeBezeichnung".ToUpper())) sonderfreigabebezeichnung = ConversionHelper.ToString(namedParameters.FirstOrDefault(p => p.Name.ToUpper() == "SonderfreigabeBezeichnung".ToUpper())?.Value);
								charge = manager.ChargeSonderfreigabe(
									charge,
									sonderfreigabe,
									sonderfreigabebezeichnung,
									mitpaletten,
									nuripalinbestand,
									rekursiv,
									aufrufer,
									out focus) ?? new ChargeMainContainer(manager.Mandant);
								break;
							}
						}

						// Unbeprobt and Freigeben pass only the shared options, and they run here
						// after the first switch has skipped them.
						switch (methodName)
						{
						case "ChargeUnbeprobt":
							charge = manager.ChargeUnbeprobt(
								charge,
								mitpaletten,
								nuripalinbestand,
								rekursiv,
								aufrufer,
								out focus) ?? new ChargeMainContainer(manager.Mandant);
							break;
						case "ChargeFreigeben":
							charge = manager.ChargeFreigeben(
								charge,
								mitpaletten,
								nuripalinbestand,
								rekursiv,
								aufrufer,
								out focus) ?? new ChargeMainContainer(manager.Mandant);
							break;
						}

						chargeResult = ChargeMainDataContainer.ToDataContainer(manager.Mandant, charge);

						// For status operations the focus always points at the Charge field with
						// no column.
						if (!String.IsNullOrEmpty(focus))
						{
							// focus-Zielfeld setzen
							focusCellData = new FocusCellData
							{
								FocusFieldname = "Charge",
								FocusUuid = focus,
								FocusColumnname = string.Empty
							};
						}

						// Übertragungsstatus
						hasCustomValues = true;
						hasWorkbenchValues = true;

						// Errors an die Response-Message anhängen
						if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);

						// Infomessages an die Response-Message anhängen
						if (manager.InfoMessageList.Any()) infoMessageList.AddRange(manager.InfoMessageList);

						break;
					}
				case "ChargeSperrgrundSperren":
				case "ChargeSperrgrundFreigeben":
					{
						string focus = null;

						// The dirty tag is read from the incoming charge bag before the manager
						// call, so it reflects the client's state and not the result's.
						var focusDirty = DataServiceHelper.GetIsDirtyTag(charge.Bag);

						var aufrufer = manager.AppContext.CurrentUser;

						switch (methodName)
						{
						case "ChargeSperrgrundSperren":
							// Both Sperrgrund operations call the same manager method. Only the
							// first argument differs (true here, false for Freigeben), while the
							// other three flags stay fixed.
							charge = manager.ChargeSperrgrundAktivieren(
								charge,
								true,
								true,
								true,
								false,
								aufrufer,
								out focus) ?? new ChargeMainContainer(manager.Mandant);
							break;
						case "ChargeSperrgrundFreigeben":
							charge = manager.ChargeSperrgrundAktivieren(
								charge,
								false,
								true,
								true,
								false,
								aufrufer,
								out focus) ?? new ChargeMainContainer(manager.Mandant);
							break;
						}

						chargeResult = ChargeMainDataContainer.ToDataContainer(manager.Mandant, charge);

						if (!String.IsNullOrEmpty(focus))
						{
							// focus-Zielfeld setzen
							focusCellData = new FocusCellData
							{
								FocusFieldname = "Sperrgruende",
								FocusUuid = focus,
								FocusColumnname = "Sperrgrund"
							};
						}

						// Übertragungsstatus
						hasCustomValues = true;

						// wenn Focussieren, dann überprüfen ob FocusDirty false ist, wenn ja dan Workbench setzen
						hasWorkbenchValues = false;

						// Workbench values are sent only when the incoming tag exists and is
						// false. A missing tag or a true tag leaves them off.
						if (focusDirty.HasValue && !focusDirty.Value) hasWorkbenchValues = true;

						// Errors an die Response-Message anhängen
						if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);

						// Infomessages an die Response-Message anhängen
						if (manager.InfoMessageList.Any()) infoMessageList.AddRange(manager.InfoMessageList);

						break;
					}
				case "ChargeVersandeinheitenAnzeigen":
				case "ChargeVersandeinheitenAnzeigenAndResetDirty":
					{
						// The return value is not used, so the call's effect reaches the response
						// only through the same charge instance, which is converted next.
						manager.ChargenVersandeinheitenAnzeigen(charge);
						chargeResult = ChargeMainDataContainer.ToDataContainer(manager.Mandant, charge);

						// Übertragungsstatus
						hasCustomValues = true;
						hasWorkbenchValues = false;

						// The two method names differ only here: the AndResetDirty variant also
						// sends workbench values.
						if (methodName == "ChargeVersandeinheitenAnzeigenAndResetDirty") hasWorkbenchValues = true;

						// Errors an die Response-Message anhängen
						if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);

						// Infomessages an die Response-Message anhängen
						if (manager.InfoMessageList.Any()) infoMessageList.AddRange(manager.InfoMessageList);

						break;
					}
				// Analysis features are shown with custom values only; workbench values stay
				// false.
				case "AnalysenmerkmaleAnzeigen":
					{
						manager.ChargenAnalysenmerkmaleAnzeigen(charge);
						chargeResult = ChargeMainDataContainer.ToDataContainer(manager.Mandant, charge);

						// Übertragungsstatus
						hasCustomValues = true;

						// Errors an die Response-Message anhängen
						if (manager.Errors.Count > 0) manager.Errors.CopyTo(errors);

						// Infomessages an die Response-Message anhängen
						if (manager.InfoMessageList.Any()) infoMessageList.AddRange(manager.InfoMessageList);

						break;
					}

				// Unknown method names throw. The exception is logged and rethrown by the catch
				// below.
				default:
					// Leite eine Aktion ein, die nicht unterstützt wird
					throw new NotImplementedException($"Die Methode '{methodName}' ist nicht implementiert.");
				}

				// Daten für die Darstellung im RealTimeData-Client aufbereiten
				ChargeRepresentationHelper.SetRepresentationInformation(charge, chargeResult, hasCustomValues, isDirty, hasWorkbenchValues);

				// Focussierung setzen
				if (focusCellData != null)
				{
					// The focus uuid is parsed with Guid.Parse, so a non-empty string that is not
					// a Guid throws a FormatException that ends in the catch block. An empty
					// string becomes Guid.Empty.
					var focussierung = new RepresentationInformationTagsManager(chargeResult);
					focussierung.SetFocusedCellParams.Add(new SetFocusedCellParam
					{
						FocusedFieldname = focusCellData.FocusFieldname,
						FocusedUUID = string.IsNullOrEmpty(focusCellData.FocusUuid) ? Guid.Empty : Guid.Parse(focusCellData.FocusUuid),
						FocusedColumnname = focusCellData.FocusColumnname
					});
					// Build writes the focus parameters as tags into the result container that is
					// returned.
					focussierung.Build(chargeResult);
				}

				// Daten-Container für die Ergebnis-Message zurück geben
				var deworesponse = chargeResult == null
					? new DataServiceExecuteResponse(data)
					: new DataServiceExecuteResponse(chargeResult);
				// The status is Ok even when errors were collected; errors and info messages
				// travel in the response through AppendErrorsToResponse.
				deworesponse.Status = DataActionResultStatus.Ok;

				// Errors an die Response-Message anhängen
				RepresentationHelper.AppendErrorsToResponse(deworesponse, errors, infoMessageList);

				return deworesponse;
			}
			catch (Exception ce)
			{
				// The exception is logged and added to the local error list, then rethrown with
				// throw; so the caller receives the original stack trace.
				TraceLog.LogException(ce);
				errors.AppendException(ce);
				throw;
			}
		}

		/// <summary>
		/// Reads the caller from the raw FunctionCallParameter3 string, whose name is matched
		/// case-sensitively, unlike the other parameters. It returns null when the parameter is
		/// missing, is not a string, lacks "Aufrufer:=", or yields a blank value.
		/// </summary>
		private static string GetAufrufer(NamedParameters namedParameters)
		{
			var value = namedParameters.FirstOrDefault(p => p.Name == "FunctionCallParameter3")?.Value;

			if (value is string rawparameters)
			{
				if (rawparameters.Contains("Aufrufer:="))
				{
					var aufrufer = ConversionHelper.ToString(Expression.GetParameter(rawparameters, "Aufrufer"));
					if (!string.IsNullOrWhiteSpace(aufrufer)) return aufrufer;
				}

			}
			return null;
		}

		/// <summary>
		/// Die FocusCellData ist ein DTO für die Inforamtionen die in den RDD-Client-Zurückgegeben werden,
		/// damit das Frontend die künstliche Focussierung nachstellt
		/// </summary>
		internal class FocusCellData
		{
			/// <summary>
			/// All three fields default to empty strings; the uuid stays a string until it is
			/// parsed when the focus tags are built.
			/// </summary>
			public string FocusUuid = string.Empty;

			public string FocusColumnname = string.Empty;

			public string FocusFieldname = string.Empty;
		}
		#endregion
	}
}
