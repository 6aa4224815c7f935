/*
 * Three macro processes that a client calls by name, each reading and returning a NamedParameters
 * collection. DispoStapel picks an action from "_Method": it either builds purchase documents from
 * a disposition batch through a build engine, or deletes a batch's rows from three tables in a
 * fixed order. GrundlagenMandanteneinstellungen picks from "_Methode": it either splits or
 * combines a five-flag bit value, or switches location handling on or off in
 * abaDisStandortMapping. VerkaufsbelegErstellen runs a sales document build engine. Both engine
 * paths check the license before any work and write the document count and a session id back into
 * the same parameters object they return.
 */
using System;
using System.Linq;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Disposition.Helpers;
using Konstanten = belnetor.Sage100.Wawi.Disposition.DispoKonstanten;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
	/// <summary>
	/// Macro for disposition batches; the batch is identified by the "_Dispostapel" parameter,
	/// which is passed to the engine as Stapelkennung or used in the delete queries.
	/// </summary>
	public class DispoStapel : MacroProcessBase
	{

		protected override string Name
		{
			get
			{
				return "DispoStapel";
			}
		}

		protected override NamedParameters Execute(NamedParameters parameters,
			ref bool cancel, ref string cancelMessage)
		{
			NamedParameters result;

			try
			{
				// A missing "_Method" throws here, and the catch below logs it, sets cancel and
				// rethrows, so the caller gets an exception rather than a result.
				if (!parameters.Any(p => p.Name == "_Method"))
				{
					throw new ArgumentNullException("Method");
				}

				//Typ
				var method = parameters.TryGetItem("_Method").Value;

				// Any other method value returns the parameters unchanged, with cancel untouched.
				switch (method)
				{
					case "DispoStapelToBestellung":
						result = HandleDispostapelBestellung(parameters, ref cancel, ref cancelMessage);
						break;
					case "DispoStapelLoeschen":
						// The delete handler can report a refusal only through cancel and
						// cancelMessage, not by throwing, so the unchanged parameters are still
						// returned.
						HandleDispostapelDelete(parameters, ref cancel, ref cancelMessage);
						result = parameters;
						break;
					default:
						result = parameters;
						break;
				}

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				cancel = true;
				cancelMessage = e.Message;

				// Cancel + Message wird in Client nicht verarbeitet, hatte es selber implementiert
				throw e;
			}
		}

		/// <summary>
		/// Copies the caller's parameters into a ParameterBag under the engine's key names, checks
		/// the license, runs the engine, and on success adds "_AnzahlBelege" and "_SessionId" to
		/// the incoming parameters. Any failure is thrown on to Execute, which sets cancel.
		/// </summary>
		private NamedParameters HandleDispostapelBestellung(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			try
			{
				var parameterBag = new ParameterBag();

				// Prüfung ob der Parameter Dispostapel übergeben wurde
				if (!parameters.Any(p => p.Name == "_Dispostapel"))
					throw new ArgumentNullException("Dispostapel");

				// Pflichtparamter
				parameterBag.StringValues["Stapelkennung"] = parameters.TryGetItem("_Dispostapel").Value.ToString1();

				// Optionale Parameter
				if (parameters.Any(p => p.Name == "_Belegkennzeichen"))
					parameterBag.StringValues["Belegkennzeichen"] = parameters.TryGetItem("_Belegkennzeichen")?.Value.ToString1();

				// When "_Belegkennzeichen" was not passed or is blank, the document code falls
				// back to "EBB".
				if (string.IsNullOrWhiteSpace(parameterBag.StringValues["Belegkennzeichen"]))
					parameterBag.StringValues["Belegkennzeichen"] = "EBB";

				// SessionId reaches the engine only when the caller supplied one.
				if (parameters.Any(p => p.Name == "_SessionId"))
					parameterBag.IntegerValues["SessionId"] = parameters.TryGetItem("_SessionId").Value.ToInt32();



				// Belegdatum aus dem Kontext verwenden
				parameterBag.StringValues["Belegdatum"] = base.Context.ApplicationDate.ToString1();
				// Document date and year always come from the application context; the caller
				// cannot override them.
				parameterBag.IntegerValues["Belegjahr"] = base.Context.ApplicationYear;

				// SecurityCheck
				var appStateInfo = new ApplicationStateInfo();

				// The license is checked after the parameters are collected but before the engine
				// is created. If it fails, the messages gathered in appStateInfo are preferred,
				// and the generic text is used only when there are none.
				if (!belnetor.Sage100.Wawi.Disposition.Helpers.SecurityHelper.LicenseValid(this.Mandant, Konstanten.Security.SecurityApps.RPW_Dispo, true, appStateInfo))
				{
					if (appStateInfo.Any())
						throw new ApplicationException(appStateInfo.GetDescriptionSummary());

					throw new ApplicationException("Lizenzprüfung fehlgeschlagen.");
				}

				// Prepare must receive the filled bag before Execute runs; the engine's results
				// and errors are read only after Execute.
				var buildEngine = new DispoStapelBestellungBuildEngine(base.Mandant);
				buildEngine.Prepare(parameterBag);
				buildEngine.Execute();
				// Any recorded engine error aborts the call with the engine's error summary, so no
				// count or session id is written back.
				if (buildEngine.Errors.NumberOfErrors > 0)
				{
					throw new ApplicationException("Bestellung erzeugen fehlgeschlagen. " + buildEngine.Errors.GetDescriptionSummary());
				}
				else
				{
					// The reported count is the number of entries in AbfBelege, not in
					// ResultItems.
					parameters.Add(new NamedParameter("_AnzahlBelege", buildEngine.AbfBelege.Count.ToString(), DataTypeSimple.Integer));
					// Only the first result item's session id is used; with no result items this
					// is the default value of the SessionId type.
					var _sessionId = buildEngine.ResultItems.Select(m => m.SessionId).FirstOrDefault();

					// Session für gefilterte Ansicht setzen
					if (!parameters.Any(p => p.Name == "_SessionId"))
						parameters.Add(new NamedParameter("_SessionId", _sessionId.ToString(), DataTypeSimple.Integer));

					// This overwrites any session id the caller passed in, so the returned
					// "_SessionId" is always the engine's value.
					parameters.TryGetItem("_SessionId").Value = _sessionId.ToString();
				}

				cancel = false;
				cancelMessage = string.Empty;

				return parameters;
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}

		/// <summary>
		/// Deletes one batch in this order: cause rows, then positions, then a check for remaining
		/// positions, and only then the batch header. If positions remain, it sets cancel and a
		/// message instead of throwing.
		/// </summary>
		private void HandleDispostapelDelete(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			// Prüfung ob der Parameter Dispostapel übergeben wurde
			if (!parameters.Any(p => p.Name == "_Dispostapel"))
				throw new ArgumentNullException("Dispostapel");

			// Pflichtparamter
			var dispoStapelKennung = parameters.TryGetItem("_Dispostapel")?.Value.ToString1();



			// Löschfehler in micsdisposition beheben.. Verursacher müssen vorzeitig gelöscht werden..weil es keine zusammengesetzten keys mehr im verursacher gibt.
			var sql = "DELETE FROM ELBELORDispoStapelPositionenVerursacher "
					+ "   WHERE Mandant = @Mandant AND Dispositionsart = 0 "
					+ "      AND DispoPosID IN (SELECT ID From ELBELORDispostapelPositionen WHERE Mandant = @Mandant AND Stapelkennung = @Stapelkennung)";
			// Only cause rows with Dispositionsart 0 are removed, and only those whose DispoPosID
			// belongs to a position of this batch.
			Mandant.MainDevice.Execute(sql, new {Mandant = Mandant.Id, Stapelkennung = dispoStapelKennung });

			// Alle Dispostapel Positionen des Stapels löschen
			sql = "DELETE FROM ELBELORDispostapelPositionen WHERE Mandant = @Mandant AND Stapelkennung = @Stapelkennung";
			Mandant.MainDevice.Execute(sql, new { Mandant = Mandant.Id, Stapelkennung = dispoStapelKennung });

			// Prüfen ob noch Positionen für den Stapel vorhanden sind
			sql = "SELECT Artikelnummer, AuspraegungID, Bestelltermin FROM ELBELORDispostapelPositionen WHERE Mandant = @Mandant AND Stapelkennung = @Stapelkennung";
			// The positions were deleted just above, so this normally finds nothing and the header
			// is deleted. Any positions still present block deletion of the header.
			var exists = Mandant.MainDevice.Exists(sql, new { Mandant = Mandant.Id, Stapelkennung = dispoStapelKennung });

			// Falls noch Positionen da sind --> Fehler ausgeben
			if (!exists)
			{
				// Stapelkennugn löschen
				sql = "DELETE FROM ELBELORDispostapel WHERE Mandant = @Mandant AND Stapelkennung = @Stapelkennung";
				Mandant.MainDevice.Execute(sql, new { Mandant = Mandant.Id, Stapelkennung = dispoStapelKennung });
			}
			else
			{
				// No exception is raised here, so Execute returns normally with cancel set to
				// true.
				cancel = true;
				cancelMessage = "Kein Löschen von Dispostapeln wenn noch Positionen unter dem Stapelnamen existieren";
			}
		}

		/// <summary>
		/// No preparation is done; each call does all its work in Execute.
		/// </summary>
		protected override void Prepare()
		{

		}

	}

	// NoName abgeflachte Grundlagen Mandanteneinstellungen XML, im Ermangelung einer besseren Lösung muß das jetzt so aussehen
	internal class GrundlagenMandanteneinstellungen : MacroProcessBase
	{

		protected override string Name
		{
			get
			{
				return "GrundlagenMandanteneinstellungen";
			}
		}

		/// <summary>
		/// Both bit methods go to one handler, which chooses its direction from "_Methode" again.
		/// Unknown methods return the parameters unchanged.
		/// </summary>
		protected override NamedParameters Execute(NamedParameters parameters,
			ref bool cancel, ref string cancelMessage)
		{
			NamedParameters result;

			try
			{
				if (!parameters.Any(p => p.Name == "_Methode"))
				{
					throw new ArgumentNullException("_Methode");
				}

				//Typ
				string methode = parameters.TryGetItem("_Methode").Value.ToString1();

				switch (methode)
				{
					case "GetPlanermittlungAufBasisBits":
					case "SetPlanermittlungAufBasisBits":
						parameters = GetSetPlanermittlungAufBasisBits(parameters, ref cancel, ref cancelMessage);
						break;
					case "SetStandortBeruecksichtigen":
						parameters = SetStandortBeruecksichtigen(parameters, ref cancel, ref cancelMessage);
						break;
					default:
						break;
				}

				return parameters;
			}
			catch (Exception ex)
			{
				cancel = true;
				cancelMessage = ex.Message;

				// Cancel + Message wird in Client nicht verarbeitet, hatte es selber implementiert
				throw ex;
			}
		}

		/// <summary>
		/// All six value parameters must be present for both directions, even though Get only reads
		/// the combined value and Set only reads the five flags.
		/// </summary>
		private NamedParameters GetSetPlanermittlungAufBasisBits(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			try
			{
				if (!parameters.Any(p => p.Name == "_Methode"))
					throw new ArgumentNullException("_Methode");

				if (!parameters.Any(p => p.Name == "_PlanermittlungAufBasisBitsValue"))
					throw new ArgumentNullException("PlanermittlungAufBasisBitsValue");

				if (!parameters.Any(p => p.Name == "_PlanermittlungAufBasisBitAbsatzplanung"))
					throw new ArgumentNullException("PlanermittlungAufBasisBitAbsatzplanung");

				if (!parameters.Any(p => p.Name == "_PlanermittlungAufBasisBitOffeneRV"))
					throw new ArgumentNullException("PlanermittlungAufBasisBitOffeneRV");

				if (!parameters.Any(p => p.Name == "_PlanermittlungAufBasisBitOffeneAuftraege"))
					throw new ArgumentNullException("PlanermittlungAufBasisBitOffeneAuftraege");

				if (!parameters.Any(p => p.Name == "_PlanermittlungAufBasisBitOffeneAuftraegeAktion"))
					throw new ArgumentNullException("PlanermittlungAufBasisBitOffeneAuftraegeAktion");

				if (!parameters.Any(p => p.Name == "_PlanermittlungAufBasisBitFertigungsbedarf"))
					throw new ArgumentNullException("PlanermittlungAufBasisBitFertigungsbedarf");



				string methode = parameters.TryGetItem("_Methode").Value.ToString1();

				int PlanermittlungAufBasisBitsValue = parameters.TryGetItem("_PlanermittlungAufBasisBitsValue").Value.ToInt32();
				int PlanermittlungAufBasisBitAbsatzplanung = parameters.TryGetItem("_PlanermittlungAufBasisBitAbsatzplanung").Value.ToInt32();
				int PlanermittlungAufBasisBitOffeneRV = parameters.TryGetItem("_PlanermittlungAufBasisBitOffeneRV").Value.ToInt32();
				int PlanermittlungAufBasisBitOffeneAuftraege = parameters.TryGetItem("_PlanermittlungAufBasisBitOffeneAuftraege").Value.ToInt32();
				int PlanermittlungAufBasisBitOffeneAuftraegeAktion = parameters.TryGetItem("_PlanermittlungAufBasisBitOffeneAuftraegeAktion").Value.ToInt32();
				int PlanermittlungAufBasisBitFertigungsbedarf = parameters.TryGetItem("_PlanermittlungAufBasisBitFertigungsbedarf").Value.ToInt32();


				// Get stores each flag as its masked bit value, not as 0 or 1. For example, a
				// combined value of 13 gives Absatzplanung 1, OffeneRV 0, OffeneAuftraege 4,
				// OffeneAuftraegeAktion 8 and Fertigungsbedarf 0.
				if (methode == "GetPlanermittlungAufBasisBits")
				{
					PlanermittlungAufBasisBitAbsatzplanung = PlanermittlungAufBasisBitsValue.ToInt32() & 1;
					PlanermittlungAufBasisBitOffeneRV = PlanermittlungAufBasisBitsValue.ToInt32() & 2;
					PlanermittlungAufBasisBitOffeneAuftraege = PlanermittlungAufBasisBitsValue.ToInt32() & 4;
					PlanermittlungAufBasisBitOffeneAuftraegeAktion = PlanermittlungAufBasisBitsValue.ToInt32() & 8;
					PlanermittlungAufBasisBitFertigungsbedarf = PlanermittlungAufBasisBitsValue.ToInt32() & 16;

					parameters.TryGetItem("_PlanermittlungAufBasisBitAbsatzplanung").Value = PlanermittlungAufBasisBitAbsatzplanung.ToString();
					parameters.TryGetItem("_PlanermittlungAufBasisBitOffeneRV").Value = PlanermittlungAufBasisBitOffeneRV.ToString();
					parameters.TryGetItem("_PlanermittlungAufBasisBitOffeneAuftraege").Value = PlanermittlungAufBasisBitOffeneAuftraege.ToString();
					parameters.TryGetItem("_PlanermittlungAufBasisBitOffeneAuftraegeAktion").Value = PlanermittlungAufBasisBitOffeneAuftraegeAktion.ToString();
					parameters.TryGetItem("_PlanermittlungAufBasisBitFertigungsbedarf").Value = PlanermittlungAufBasisBitFertigungsbedarf.ToString();
				}
				else if (methode == "SetPlanermittlungAufBasisBits")
				{
					// Adding the flags reproduces the mask when each flag holds 0 or its own bit
					// value, as Get writes them. For example, 1 + 0 + 4 + 8 + 0 gives 13.
					PlanermittlungAufBasisBitsValue = PlanermittlungAufBasisBitAbsatzplanung + PlanermittlungAufBasisBitOffeneRV + PlanermittlungAufBasisBitOffeneAuftraege + PlanermittlungAufBasisBitOffeneAuftraegeAktion + PlanermittlungAufBasisBitFertigungsbedarf;
					parameters.TryGetItem("_PlanermittlungAufBasisBitsValue").Value = PlanermittlungAufBasisBitsValue.ToString();
				}

				return parameters;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);

				cancel = true;
				cancelMessage = ex.Message;
				throw ex;
			}
		}

		/// <summary>
		/// Reads "_StandortBeruecksichtigen" as a boolean. Switching on writes each saved
		/// DisStandortKonfiguriert back into DisStandort, then deletes rows that have no saved
		/// value. Each case runs two separate statements against the client's rows.
		/// </summary>
		private NamedParameters SetStandortBeruecksichtigen(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
		{
			try
			{
				if (!parameters.Any(p => p.Name == "_StandortBeruecksichtigen"))
					throw new ArgumentNullException("StandortBeruecksichtigen");

				var mode = parameters.TryGetItem("_StandortBeruecksichtigen").Value.ToBoolean();

				// Switching off first saves the current location in DisStandortKonfiguriert, but
				// only where the value is not 'ohne'. It then sets
				// every row to 'ohne', so the order of these two statements matters.
				if (!mode)
				{
					// standorte konfiguriert nicht beachten
					var sql = "update abaDisStandortMapping set DisStandortKonfiguriert = DisStandort where Mandant = @mandant and DisStandort <> 'ohne'";
					Mandant.MainDevice.Execute(sql, new { mandant = Mandant.Id });

					// standort auf ohne setzen
					sql = "update abaDisStandortMapping set DisStandort = 'ohne' where Mandant = @mandant";
					Mandant.MainDevice.Execute(sql, new { mandant = Mandant.Id });
				}
				else
				{
					// alte standorte configuriert wieder freigeben
					var sql = "update abaDisStandortMapping set DisStandort = DisStandortKonfiguriert where Mandant = @mandant and DisStandortKonfiguriert is not null";
					// Only rows with a saved value are restored. DisStandortKonfiguriert is not
					// cleared, so it keeps that value until the next switch-off overwrites it for
					// rows that are not 'ohne'.
					Mandant.MainDevice.Execute(sql, new { mandant = Mandant.Id });

					// neue standorte löschen
					sql = "delete from abaDisStandortMapping where Mandant = @mandant and DisStandortKonfiguriert is null";
					// This must follow the restore. It removes every row without a saved value,
					// such as rows added while location handling was off.
					Mandant.MainDevice.Execute(sql, new { mandant = Mandant.Id });
				}

				return parameters;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);

				cancel = true;
				cancelMessage = ex.Message;
				throw ex;
			}
		}
		/// <summary>
		/// No preparation is done for this macro.
		/// </summary>
		protected override void Prepare()
		{

		}

	}

	/// <summary>
	/// Macro that creates sales documents with VerkaufsbelegBuildEngine. Unlike the other macros,
	/// it does not choose an action from a method parameter.
	/// </summary>
	public class VerkaufsbelegErstellen : MacroProcessBase
	{

		protected override string Name
		{
			get
			{
				return "VerkaufsbelegErstellen";
			}
		}

		/// <summary>
		/// Document code and delivery date are optional and passed on only when present. On success
		/// the same parameters object is returned with "_AnzahlBelege" and "_SessionId" added.
		/// </summary>
		protected override NamedParameters Execute(NamedParameters parameters,
			ref bool cancel, ref string cancelMessage)
		{
			try
			{
				var parameterBag = new ParameterBag();

				// Optionale Parameter
				if (parameters.Any(p => p.Name == "_Belegkennzeichen"))
					parameterBag.StringValues["Belegkennzeichen"] = parameters.TryGetItem("_Belegkennzeichen")?.Value.ToString1();

				if (parameters.Any(p => p.Name == "_Liefertermin"))
					parameterBag.StringValues["Liefertermin"] = parameters.TryGetItem("_Liefertermin")?.Value.ToString1();

				// SecurityCheck
				var appStateInfo = new ApplicationStateInfo();

				if (!belnetor.Sage100.Wawi.Disposition.Helpers.SecurityHelper.LicenseValid(this.Mandant, Konstanten.Security.SecurityApps.RPW_Dispo, true, appStateInfo))
				{
					if (appStateInfo.Any())
						throw new ApplicationException(appStateInfo.GetDescriptionSummary());

					throw new ApplicationException("Lizenzprüfung fehlgeschlagen.");
				}

				var buildEngine = new VerkaufsbelegBuildEngine();
				// The engine is initialised with the client, its id, the application date and the
				// year cast to short before Prepare and Execute are called.
				buildEngine.Init(Mandant, Mandant.Id, base.Context.ApplicationDate, (short)base.Context.ApplicationYear);
				buildEngine.Prepare(parameterBag);
				buildEngine.Execute(0);

				if (buildEngine.Errors.NumberOfErrors > 0)
				{
					throw new ApplicationException("Verkaufsbeleg erzeugen fehlgeschlagen. " + buildEngine.Errors.GetDescriptionSummary());
				}
				else
				{
					// The count and the session id both come from DisponierenResults; with no
					// results the session id is the default value of its type.
					parameters.Add(new NamedParameter("_AnzahlBelege", buildEngine.DisponierenResults.Count.ToString(), DataTypeSimple.Integer));
					var _sessionId = buildEngine.DisponierenResults.Select(m => m.SessionId).FirstOrDefault();
					parameters.Add(new NamedParameter("_SessionId", _sessionId.ToString(), DataTypeSimple.Integer));
				}

				cancel = false;
				cancelMessage = string.Empty;

				return parameters;
			}
			catch (Exception ex)
			{
				// Unlike the other macros, failures here are neither logged nor rethrown: the
				// caller gets the parameters back with cancel set and the exception's message.
				cancel = true;
				cancelMessage = ex.Message;
				return parameters;
			}
		}

		protected override void Prepare()
		{

		}

	}

}
