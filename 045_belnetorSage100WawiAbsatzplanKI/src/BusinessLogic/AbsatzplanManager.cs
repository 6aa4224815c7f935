/*
 * Loads, prepares and saves a sales plan for one client from an import item and a forecast import.
 * The constructor keeps the client and an import item. Initialize reads the operative plan numbers
 * for the item's plan type, then either fills the item from a stored plan or resets it to
 * defaults, depending on the import mode. Validate checks the item for its mode. Prepare builds
 * the plan header and merges forecast rows into the plan positions. Execute saves whatever plan
 * Initialize or Prepare last placed in _plan, so one of them must run first.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Absatzplanung;
using Renlarex.OfficeLine.Shared;

using belnetor.AbsatzplanKI;
using static belnetor.AbsatzplanKI.abaEnum;
using belnetor.AbsatzplanKI.Data;
using belnetor.AbsatzplanKI.Entities;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.AbsatzplanKI.BusinessLogic
{
	public class AbsatzplanManager
	{
		private Mandant _mandant;
		/// <summary>
		/// Set by FillAbsatzplanImportItem during Initialize, and replaced by PrepareKopf. Execute
		/// saves this instance.
		/// </summary>
		private Plan _plan;
		/// <summary>
		/// Only the two-argument constructor creates this. After the parameterless constructor,
		/// Errors stays null.
		/// </summary>
		private ApplicationStateInfo _errors;
		/// <summary>
		/// Initialize changes this item in place. Its ImportKIMethode chooses the quantity in
		/// GetMengeByKIMethode, even when Prepare is handed a different item.
		/// </summary>
		private AbsatzplanImportItem _tabsatzplanImportItem;

		public Plan Plan { get { return _plan; } }
		public ApplicationStateInfo Errors { get { return _errors; } }

		#region CStructor
		public AbsatzplanManager()
		{

		}
		/// <summary>
		/// Holds references to both arguments, so later changes to the item are visible to its
		/// owner.
		/// </summary>
		public AbsatzplanManager(Mandant mandant, AbsatzplanImportItem tabsatzplanImportItem)
		{
			_mandant = mandant;
			_errors = new ApplicationStateInfo();
			
			_tabsatzplanImportItem = tabsatzplanImportItem;

		}
		#endregion

		#region Public
		/// <summary>
		/// Uses the client's current connection and transaction to find operative plans of the
		/// item's plan type, then reshapes the item according to its import mode.
		/// </summary>
		public void Initialize()
		{
			TraceLog.LogVerbose("AbsatzplanManager.Initialize BEGIN");
			try
			{
				IEnumerable<string> plannummern= AbsatzplanData.GetOperativPlan(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, (short)_tabsatzplanImportItem.Planart);
				switch ((AbsatzplanImportModus)_tabsatzplanImportItem.ImportModus)
				{
					case AbsatzplanImportModus.PlanErweitern:
						// Exactly one operative plan makes the mode switch to extending that plan,
						// so later steps never see the PlanErweitern mode in this
						// case. With zero or several plans, the item is reset and an error is
						// recorded instead.
						if (plannummern.Count()==1)
						{
							_tabsatzplanImportItem.Plannummer= plannummern.FirstOrDefault();
							_tabsatzplanImportItem.ImportModus = AbsatzplanImportModus.PlanErweiternAuswahl;
							FillAbsatzplanImportItem();
						}
						else if (plannummern.Count() > 1)
						{
							FillAbsatzplanImportItemDefault();
							Errors.AppendError(25020, "Auswahl 'Import-Modus' nicht möglich! Es existieren mehr als ein operativer Absatzplan!");
						}
						else if (plannummern.Count() == 0)
						{
							FillAbsatzplanImportItemDefault();
							Errors.AppendError(25020, "Auswahl 'Import-Modus' nicht möglich! Es existiert keiner operativer Absatzplan!");
						}
						break;
					// The plan number comes from PlannummerAuswahl. An empty or whitespace
					// selection leaves the item at defaults and does not load a plan.
					case AbsatzplanImportModus.PlanErweiternAuswahl:
						FillAbsatzplanImportItemDefault();
						_tabsatzplanImportItem.Plannummer = _tabsatzplanImportItem.PlannummerAuswahl;
						if (!String.IsNullOrWhiteSpace(_tabsatzplanImportItem.Plannummer))
							FillAbsatzplanImportItem();
						break;
					// A new plan starts from the defaults: temporary plan type, monthly interval,
					// interval start, active, and no dates.
					case AbsatzplanImportModus.PlanAnlage:
						FillAbsatzplanImportItemDefault();
						break;
				}
				
			}
			catch (Exception ex)
			{
				// Logged and rethrown so the caller still sees the failure. The finally block
				// writes the END trace in every case.
				TraceLog.LogException(ex);
				throw;
			}
			finally
			{
				TraceLog.LogVerbose("AbsatzplanManager.Initialize END");
			}
		}
		/// <summary>
		/// The header must come first, because PreparePositionen filters rows by the plan dates and
		/// copies the change user and date that PrepareKopf sets on the plan.
		/// </summary>
		public void Prepare(AbsatzplanImportItem tabsatzplanItem)
		{
			TraceLog.LogVerbose("AbsatzplanManager.Prepare BEGIN");
			try
			{
				PrepareKopf(tabsatzplanItem);
				PreparePositionen(tabsatzplanItem);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
			finally
			{
				TraceLog.LogVerbose("AbsatzplanManager.Prepare END");
			}
		}
		public void Execute()
		{
			TraceLog.LogVerbose("AbsatzplanManager.Execute BEGIN");
			try
			{
				// A new plan has no handle yet, so one is drawn from the "ELBELORArtikelPlanung"
				// counter before saving. Existing plans keep their handle.
				if (_plan.PlanHandle == 0)
					_plan.PlanHandle = _mandant.MainDevice.GetTan("ELBELORArtikelPlanung", 0);

				// Save reports failure through its return value, so the plan's own error summary
				// is wrapped into an exception here.
				if (!_plan.Save())
					throw new Exception("Absatzplan konnte nicht gespeichert werden: " + _plan.Errors.GetDescriptionSummary());
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
			finally
			{
				TraceLog.LogVerbose("AbsatzplanManager.Execute END");
			}
		}
		public Boolean Validate()
		{
			TraceLog.LogVerbose("AbsatzplanManager.Validate BEGIN");
			Boolean validateSuccess = false;
			try
			{
				switch ((AbsatzplanImportModus)_tabsatzplanImportItem.ImportModus)
				{
					// Always false here, because Initialize turns the one valid case of this mode
					// into PlanErweiternAuswahl. Any mode outside the three cases also stays
					// false.
					case AbsatzplanImportModus.PlanErweitern:
						validateSuccess = false;
						break;
					case AbsatzplanImportModus.PlanErweiternAuswahl:
						validateSuccess = ValidatePlanErweitern();
						break;
					case AbsatzplanImportModus.PlanAnlage:
						validateSuccess = ValidatePlanAnlegen();
						break;
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
			finally
			{
				TraceLog.LogVerbose("AbsatzplanManager.Validate END");
			}
			return validateSuccess;
		}
		/// <summary>
		/// Public, so it can be called without Validate. It reads the constructor-held item, not
		/// the item passed to Prepare.
		/// </summary>
		public Boolean ValidatePlanErweitern()
		{
			Boolean validateSuccess = false;
			try
			{
				// Passes when both dates are set and the start is not after the end. A start equal
				// to the end is accepted, while a missing date on either side fails.
				validateSuccess = (!_tabsatzplanImportItem.Planstart.HasValue || !_tabsatzplanImportItem.Planende.HasValue || _tabsatzplanImportItem.Planstart > _tabsatzplanImportItem.Planende) ?false:true;

			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}

			return validateSuccess;
		}

		public Boolean ValidatePlanAnlegen()
		{
			Boolean validateSuccess = false;
			try
			{

			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}

			return validateSuccess;
		}
		#region Privat_Methoden

		/// <summary>
		/// Reads the plan with the item's number into _plan and copies the header onto the held
		/// item. The enum casts map values by their underlying numbers.
		/// </summary>
		private void FillAbsatzplanImportItem()
		{
			_plan = new Plan();
			_plan.Initialize(_mandant, _tabsatzplanImportItem.Plannummer);
			_plan.Read(_tabsatzplanImportItem.Plannummer);
			_tabsatzplanImportItem.Bezeichnung1 = _plan.Bezeichnung1;
			_tabsatzplanImportItem.Bezeichnung2 = _plan.Bezeichnung2;
			_tabsatzplanImportItem.Matchcode = _plan.Matchcode;
			_tabsatzplanImportItem.Planart = (AbsatzplanPlanarten)_plan.Planart;
			_tabsatzplanImportItem.Planstart = _plan.PlanungStart;
			_tabsatzplanImportItem.Planende = _plan.PlanungEnde;
			_tabsatzplanImportItem.Intervallart = (AbsatzplanIntervallArten)_plan.IntervallArt;
			_tabsatzplanImportItem.IntervallStartArt = (AbsatzplanIntervallStartArten)_plan.AbsatzZeitpunkt;
			_tabsatzplanImportItem.Aktiv = _plan.IstAktiv;
			_tabsatzplanImportItem.ErstelltBenutzer = _plan.BenutzerErstellt;
			_tabsatzplanImportItem.ErstelltDatum = _plan.DatumErstellt;
			_tabsatzplanImportItem.GeaendertBenutzer = _plan.BenutzerGeaendert;
			_tabsatzplanImportItem.GeaendertDatum = _plan.DatumGeaendert;
		}
		/// <summary>
		/// Clears the item to a blank new-plan state. It does not touch _plan, ImportModus or
		/// ImportKIMethode.
		/// </summary>
		private void FillAbsatzplanImportItemDefault()
		{
			_tabsatzplanImportItem.Plannummer = String.Empty;
			_tabsatzplanImportItem.Bezeichnung1 = String.Empty;
			_tabsatzplanImportItem.Bezeichnung2 = String.Empty;
			_tabsatzplanImportItem.Matchcode = String.Empty;
			_tabsatzplanImportItem.Planart = AbsatzplanPlanarten.Temporaer;
			_tabsatzplanImportItem.Planstart = null;
			_tabsatzplanImportItem.Planende = null;
			_tabsatzplanImportItem.Intervallart = AbsatzplanIntervallArten.Monat;
			_tabsatzplanImportItem.IntervallStartArt = AbsatzplanIntervallStartArten.Beginn;
			_tabsatzplanImportItem.Aktiv = true;
			_tabsatzplanImportItem.ErstelltBenutzer = String.Empty;
			_tabsatzplanImportItem.ErstelltDatum = null;
			_tabsatzplanImportItem.GeaendertBenutzer = String.Empty;
			_tabsatzplanImportItem.GeaendertDatum = null;
		}

		#endregion
		#endregion

		#region Private

		private void PrepareKopf(AbsatzplanImportItem tabsatzplanItem)
		{
			TraceLog.LogVerbose("AbsatzplanManager.PrepareKopf BEGIN");
			try
			{
				_plan = new Plan();
				// Only PlanAnlage builds a new plan. Every other mode reads the stored plan by
				// number and overwrites just its dates and change stamp, leaving the other header
				// fields as stored.
				if (tabsatzplanItem.ImportModus == AbsatzplanImportModus.PlanAnlage)
				{
					_plan = CreatePlan(tabsatzplanItem);
				}
				else
				{
					_plan.Initialize(_mandant, tabsatzplanItem.Plannummer);
					_plan.Read(tabsatzplanItem.Plannummer);
					// Value throws InvalidOperationException when a date is missing.
					// ValidatePlanErweitern rejects that case before this point.
					_plan.PlanungStart = tabsatzplanItem.Planstart.Value;
					_plan.PlanungEnde = tabsatzplanItem.Planende.Value;

					// This change stamp is copied later onto every position that PreparePositionen
					// updates or creates.
					_plan.BenutzerGeaendert = _mandant.Benutzer.Name;
					_plan.DatumGeaendert = DateTime.Now;
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
			finally
			{
				TraceLog.LogVerbose("AbsatzplanManager.PrepareKopf END");
			}
		}
		/// <summary>
		/// Turns forecast rows for the plan's interval type into plan positions, checks that each
		/// article exists, and collects warnings in Errors.
		/// </summary>
		private void PreparePositionen(AbsatzplanImportItem tabsatzplanItem)
		{
			TraceLog.LogVerbose("AbsatzplanManager.PreparePositionen BEGIN");
			try
			{
				// For an interval type other than month or week, or when no import of that type
				// exists, this empty item stays in place and no positions are imported.
				VorhersageImportItem vonImportVorhersageDatei = new VorhersageImportItem();
				if (tabsatzplanItem.Intervallart == AbsatzplanIntervallArten.Monat)
				{
					// A null result from the lookup keeps the empty item, so the loop below runs
					// zero times.
					vonImportVorhersageDatei = VorhersageData.GetMonat(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id) ?? vonImportVorhersageDatei;
				}
				else if (tabsatzplanItem.Intervallart == AbsatzplanIntervallArten.Woche)
				{
					vonImportVorhersageDatei = VorhersageData.GetWoche(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id) ?? vonImportVorhersageDatei;
				}
				foreach (VorhersageImportSubItem vorhersageItem in vonImportVorhersageDatei.ImportSubItems)
				{
					// Keeps only rows dated today or later that also fall inside the plan range,
					// both ends inclusive. For example, with a plan running from the first to the
					// last day of a month, a row on the last day is kept and a row from yesterday
					// is skipped.
					if (vorhersageItem.Date < DateTime.Today)
						continue;

					if (vorhersageItem.Date < _plan.PlanungStart)
						continue;

					if (vorhersageItem.Date > _plan.PlanungEnde)
						continue;

					// Unknown article numbers become warnings rather than errors, and the row is
					// skipped. The import continues.
					ArtikelItem artikelItem = _mandant.MainDevice.Entities.Artikel.GetItem(vorhersageItem.Artikelnummer, _mandant.Id);
					if (artikelItem == null)
					{
						TraceLog.LogError("Artikelnummer '" + vorhersageItem.Artikelnummer + "' wurde nicht gefunden.");
						Errors.Add(new ApplicationStateInfoItem(25020, "Artikelnummer nicht gefunden.", "Artikelnummer '" + vorhersageItem.Artikelnummer + "' wurde nicht gefunden.", ApplicationStateSeverity.Warning));
						continue;
					}

					PlanPosition planPositon = new PlanPosition();
					// A position matches on article number, variant handle and date. A match gets
					// a new quantity and change stamp, and otherwise a new position is added.
					// Rerunning the import therefore updates positions instead of duplicating
					// them, and a repeated row within one import overwrites the earlier quantity.
					if (_plan.Positionen.Any(p => p.Artikelnummer == vorhersageItem.Artikelnummer && p.AuspraegungHandle == vorhersageItem.AuspraegungsID && p.Datum == vorhersageItem.Date))
					{
						planPositon = _plan.Positionen.FirstOrDefault(p => p.Artikelnummer == vorhersageItem.Artikelnummer && p.AuspraegungHandle == vorhersageItem.AuspraegungsID && p.Datum == vorhersageItem.Date);
						planPositon.MengeBasis0 = GetMengeByKIMethode(vorhersageItem);
						planPositon.BenutzerGeaendert = _plan.BenutzerGeaendert;
						planPositon.DatumGeaendert = _plan.DatumGeaendert;
					}
					else
					{
						planPositon = CreatePlanPosition(vorhersageItem, artikelItem);
						_plan.Positionen.Add(planPositon);
					}
				}
				// Logs the collected summary as a warning even when nothing was added to Errors.
				TraceLog.LogWarning(Errors.GetDescriptionSummary());
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
			finally
			{
				TraceLog.LogVerbose("AbsatzplanManager.PreparePositionen END");
			}
		}
		/// <summary>
		/// Builds an unsaved plan from the item's header fields. The plan is always active, and its
		/// creation and change stamps are set to the current user and time.
		/// </summary>
		private Plan CreatePlan(AbsatzplanImportItem tabsatzplanItem)
		{
			try
			{
				Plan plan = new Plan();
				// A failed Initialize is turned into an exception, which aborts Prepare before any
				// positions are built.
				if (!plan.Initialize(_mandant))
					throw new Exception("Absatzplan konnte nicht initialisiert werden!");
				plan.Plannummer = tabsatzplanItem.Plannummer;
				plan.Matchcode = tabsatzplanItem.Matchcode;
				plan.Bezeichnung1 = tabsatzplanItem.Bezeichnung1;
				plan.Bezeichnung2 = tabsatzplanItem.Bezeichnung2;
				plan.Planart = (Planarten)tabsatzplanItem.Planart;
				plan.IntervallArt = (IntervallArten)tabsatzplanItem.Intervallart;
				plan.AbsatzZeitpunkt = (AbsatzZeitpunkte)tabsatzplanItem.IntervallStartArt;
				plan.PlanungStart = ConversionHelper.ToDateTime(tabsatzplanItem.Planstart);
				plan.PlanungEnde = ConversionHelper.ToDateTime(tabsatzplanItem.Planende);
				plan.IstAktiv = true;
				
				plan.BenutzerErstellt = _mandant.Benutzer.Name;
				plan.DatumErstellt = DateTime.Now;
				// The change stamp equals the creation stamp, so new positions built from it carry
				// the same user and time.
				plan.BenutzerGeaendert = plan.BenutzerErstellt;
				plan.DatumGeaendert = plan.DatumErstellt;
				return plan;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}
		/// <summary>
		/// Creates one position for the plan's interval type. Initialize failing raises an
		/// exception without a message.
		/// </summary>
		private PlanPosition CreatePlanPosition(VorhersageImportSubItem vorhersageItem, ArtikelItem artikelItem)
		{
			try
			{
				PlanPosition planPositon = new PlanPosition();
				if (!planPositon.Initialize(_mandant, _plan.IntervallArt))
					throw new Exception();
				// Copies the plan's handle as it stands during Prepare. Execute may assign a
				// handle only afterwards.
				planPositon.PlanHandle = _plan.PlanHandle;
				planPositon.Artikelnummer = vorhersageItem.Artikelnummer;
				planPositon.AuspraegungHandle = vorhersageItem.AuspraegungsID;
				planPositon.Artikelgruppe = artikelItem.Artikelgruppe;
				planPositon.Datum = vorhersageItem.Date;
				planPositon.MengeBasis0 = GetMengeByKIMethode(vorhersageItem); 
				
				// A new position takes both its creation and change stamp from the plan's change
				// stamp.
				planPositon.BenutzerErstellt = _plan.BenutzerGeaendert;
				planPositon.DatumErstellt = _plan.DatumGeaendert;
				planPositon.BenutzerGeaendert = _plan.BenutzerGeaendert;
				planPositon.DatumGeaendert = _plan.DatumGeaendert;

				return planPositon;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}
		/// <summary>
		/// Picks one forecast column according to the constructor-held item's method. A value
		/// outside the listed methods falls back to Vorhersage, the same as the Vorhersage case.
		/// </summary>
		private decimal GetMengeByKIMethode(VorhersageImportSubItem vorhersageItem)
		{
			decimal menge;
			menge = 0;
			switch ((AbsatzplanImportKIMethode)_tabsatzplanImportItem.ImportKIMethode)
			{
				case AbsatzplanImportKIMethode.Vorhersage:
					menge = vorhersageItem.Vorhersage;
					break;
				case AbsatzplanImportKIMethode.EnsembleMean:
					menge = vorhersageItem.EnsembleMean;
					break;
				case AbsatzplanImportKIMethode.ARIMA:
					menge = vorhersageItem.ARIMA;
					break;
				case AbsatzplanImportKIMethode.SARIMAX:
					menge = vorhersageItem.SARIMAX;
					break;
				case AbsatzplanImportKIMethode.HWES:
					menge = vorhersageItem.HWES;
					break;
				case AbsatzplanImportKIMethode.XGB:
					menge = vorhersageItem.XGB;
					break;
				case AbsatzplanImportKIMethode.DeepLearning:
					menge = vorhersageItem.DeepLearning;
					break;
				case AbsatzplanImportKIMethode.GAM:
					menge = vorhersageItem.GAM;
					break;
				default:
					menge = vorhersageItem.Vorhersage;
					break;
			}
			return menge; 
		}
		#endregion
	}
}
