/*
 * Turns the dispo items that are order articles with a supplier and a delivery date into purchase
 * order documents (Beleg), with one Beleg for each supplier and Standort pair, and then saves
 * them. Prepare reads the Belegkennzeichen and Formular parameters and looks up or creates the
 * Beleg through GetBeleg's cache. It then calls AddBelegPosition, which spreads the quantity over
 * matching Rahmenvertrag positions before adding a position for whatever is left. Executing runs
 * inside the base class transaction: it sets delivery dates and weeks, then calculates and saves
 * each Beleg. On success it reduces the linked Dispostapel quantities, clears the item quantities
 * and records a result; on failure it writes the error onto the linked items.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Rahmenvertrag;
using belnetor.Sage100.Integration.Standort;
using belnetor.Sage100.Integration.Standort.Data;
using belnetor.Disposition;
using belnetor.Disposition.Dispostapel;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.Disposition.Helpers;
using Renlarex.Core;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;




namespace belnetor.Sage100.Wawi.Disposition
{
	/// <summary>
	/// Concrete engine that the base Execute drives, by way of Executing, after Prepare has filled
	/// the Beleg cache.
	/// </summary>
	public class BestellungBuildEngine : belnetor.Sage100.Wawi.Disposition.BuildEngine
	{
		/// <summary>
		/// Set by Prepare; when _formular equals "Rahmenvertrag", DisponierenRahmen is used instead
		/// of Disponieren wherever a quantity is chosen.
		/// </summary>
		public string _kennzeichen;
		public string _formular;
		/// <summary>
		/// Cache keyed by "Lieferant::Standort"; Executing iterates only over the Belege in this
		/// cache.
		/// </summary>
		private readonly Dictionary<string, Beleg> _abfBelege = new Dictionary<string, Beleg>();

		public override void Prepare(Renlarex.OfficeLine.Shared.ParameterBag bag)
		{
			// Both parameters are required: a missing one throws ArgumentException, with the
			// parameter name as the message, before any Beleg is built.
			if (!bag.ExistParameter("Belegkennzeichen"))
				throw new System.ArgumentException("Belegkennzeichen");
			_kennzeichen = bag.StringValues["Belegkennzeichen"];

			if (!bag.ExistParameter("Formular"))
				throw new System.ArgumentException("Formular");
			_formular = bag.StringValues["Formular"];

			// This is a deferred LINQ filter, so it runs again each time it is enumerated,
			// including in the base Execute when items are saved; items it excludes are neither
			// ordered nor saved.
			DispoItemsInProcess = DispoItems.Where(d => d.IstBestellartikel && !string.IsNullOrWhiteSpace(d.Lieferant) && d.Liefertermin.HasValue);

			foreach (DisArtikelStatistikBenutzer item in DispoItemsInProcess)
			{
				// The Standort is loaded once per item and is not cached.
				Standort standort = StandortData.Get(Man, item.Standort);
				Beleg beleg = GetBeleg(item, standort);
				AddBelegPosition(beleg, item, standort);
			}
		}

		private Beleg GetBeleg(DisArtikelStatistikBenutzer item,
			belnetor.Sage100.Integration.Standort.Data.Standort standort
		)
		{
			// Items with the same supplier and Standort share one Beleg, so a second item for "L1"
			// at Standort "A" reuses key "L1::A". Only the first item's data, such as the
			// Rahmenvertrag dates, reaches the header.
			if (_abfBelege.ContainsKey(item.Lieferant + "::" + item.Standort))
				return _abfBelege[item.Lieferant + "::" + item.Standort];

			Beleg beleg = new Beleg(Man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.AblageBestellung);
			beleg.Initialize(_kennzeichen, AppDate, AppYear);

			beleg.Bearbeiter = Man.Benutzer.Name;

			// If SetKonto fails, the Beleg's error summary is thrown, which stops Prepare for all
			// remaining items.
			if (!beleg.SetKonto(item.Lieferant, false))
				throw new Renlarex.OfficeLine.Shared.OfficeLineException(beleg.Errors.GetDescriptionSummary());
			beleg.A0Matchcode = Man.MainDevice.Entities.Kontokorrent.GetItem(beleg.A0Konto, Man.Id).Matchcode;

			// Uses the purchase (Einkauf) rate of the Beleg's currency for its period.
			beleg.Fremdwaehrungskurs = Man.WaehrungsManager.GetWaehrung(beleg.Wkz).GetRate(Man.Id, beleg.Periode,
				Renlarex.OfficeLine.Engine.WaehrungskursTyp.Einkauf);
			beleg.RefreshSepaMandat(true, false);
			beleg.ReadStandardTexte(false);

			// Rahmenvertrag-Stammdaten-Belege (ohne Anpreis) übersteuern Datenfelder für Rahmenvertrag
			if (beleg.IstRavStammdatenBelegart())
			{
				// A null date reaches IsValidDate as default(DateTime) through GetValueOrDefault.
				if (!Renlarex.Core.Tools.DateTimeHelper.IsValidDate(item.RahmenvertragBeginn.GetValueOrDefault()))
					throw new Renlarex.OfficeLine.Shared.OfficeLineException($"Rahmenvertrag erstellen nicht möglich! Rahmenvertrag-Beginn ist kein gültiges Datum. (Artikel: {item.Artikelnummer})");
				if (!Renlarex.Core.Tools.DateTimeHelper.IsValidDate(item.RahmenvertragEnde.GetValueOrDefault()))
					throw new Renlarex.OfficeLine.Shared.OfficeLineException($"Rahmenvertrag erstellen nicht möglich! Rahmenvertrag-Ende ist kein gültiges Datum. (Artikel: {item.Artikelnummer})");
				if (!Renlarex.Core.Tools.DateTimeHelper.IsValidDate(item.RahmenvertragErsterPlantermin.GetValueOrDefault()))
					throw new Renlarex.OfficeLine.Shared.OfficeLineException($"Rahmenvertrag erstellen nicht möglich! Rahmenvertrag-Erster-Plantermin ist kein gültiges Datum. (Artikel: {item.Artikelnummer})");

				beleg.DataServiceTransfer.RAVVertragsbeginn = item.RahmenvertragBeginn.GetValueOrDefault();
				beleg.DataServiceTransfer.RAVVertragsende = item.RahmenvertragEnde.GetValueOrDefault();
				beleg.DataServiceTransfer.RAVUeberbuchbar = item.RAVUeberbuchbar.GetValueOrDefault();
			}

			// The goods-recipient address replaces the delivery address only when the Standort
			// holds a positive address number.
			if (standort.AdresseWarenempfaenger > 0)
			{
				beleg.A1AdressNummer = standort.AdresseWarenempfaenger.GetValueOrDefault();
				beleg.SetLieferadresse(standort.AdresseWarenempfaenger.GetValueOrDefault());
			}

			beleg.Bag.ShortValues["belnetorSilentMode"] = -1;
			beleg.Bag.ShortValues["belnetorAutoverarbeiten"] = -1;
			// RefreshDispostapel compares the Dispostapel's USER_Standort with item.Standort.
			beleg.UserProperties["USER_Standort"].Value = item.Standort;

			// The Beleg is cached only after every setup step has succeeded, so a Beleg whose
			// setup threw is never cached.
			_abfBelege.Add(item.Lieferant + "::" + item.Standort, beleg);

			return beleg;
		}

		private void AddBelegPosition(Beleg beleg, DisArtikelStatistikBenutzer item, belnetor.Sage100.Integration.Standort.Data.Standort standort)
		{
			// menge holds the quantity still to be placed, and it decreases as contract positions
			// take their share.
			decimal menge = item.Disponieren.GetValueOrDefault();
			if (_formular == "Rahmenvertrag")
				menge = item.DisponierenRahmen.GetValueOrDefault();

			// Rahmenvertrag references are used only for Belegarten that are not Rahmenvertrag
			// master data and that affect at least one of the four balance statistics.
			if (!beleg.IstRavStammdatenBelegart()
				&& (beleg.Belegart.GleichgewichtsStatistikBestellt
					|| beleg.Belegart.GleichgewichtsStatistikGeliefert
					|| beleg.Belegart.GleichgewichtsStatistikRetour
					|| beleg.Belegart.GleichgewichtsStatistikBerechnet
					))
			{
				List<RahmenPosRefItem> rahmenVertrPositionen
					= RahmenvertragManager.GetRahmenReferences(Man, beleg.Erfassungsart, beleg.A0Konto, item.Artikelnummer, item.AuspraegungID, item.Liefertermin.GetValueOrDefault(), item.Disponieren.GetValueOrDefault());

				// Only contract positions with remaining base quantity are used; each one yields a
				// free-text position with the synchronised contract text, followed by an article
				// position.
				foreach (RahmenPosRefItem rahmenVertragPosition in rahmenVertrPositionen.Where(rr => rr.MengeBasis > 0))
				{
					BelegPosition bp = new BelegPosition(beleg);
					bp.Positionstyp = Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Freitext;
					bp.Langtext = RahmenvertragData.SynchRahmenVertragText(rahmenVertragPosition.Rahmenvertrag.Rahmenvertragstext, null, rahmenVertragPosition.Rahmenvertrag);
					bp.LangtextHtml = Renlarex.OfficeLine.Wawi.BelegBasic.BelegFunctions.AddHtmlTagToString(bp.Langtext);
					bp.LangtextRtf = Renlarex.Core.Tools.ConversionHelper.HtmlToRtf(bp.LangtextHtml);
					beleg.Positionen.Add(bp);

					decimal mengeInRahmenCrteateArtikelPosition = menge;
					// Rahmenvertrag Überbuchbarkeit = {0,Nein} {-1,Ja}, wenn Nein, Menge in Position nicht höher als Rahmenvertrag-Menge verwenden
					if (rahmenVertragPosition.Rahmenvertrag.Ueberbuchbar == -1)
					{
						// An overbookable contract rounds up to whole packs with no limit: a need
						// of 23 with a pack of 10 gives floor(32/10)*10 = 30.
						mengeInRahmenCrteateArtikelPosition = Math.Floor((mengeInRahmenCrteateArtikelPosition + item.GebindeBasisME.GetValueOrDefault() - 1) / item.GebindeBasisME.GetValueOrDefault()) * item.GebindeBasisME.GetValueOrDefault();
					}
					else
					{
						// If the need exceeds the contract rest, the rest is rounded up to packs
						// and stepped back one pack if that overshoots. With a rest of 25 and a
						// pack of 10: 30 > 25, so 20. With a rest of 5: 10 > 5 gives 0, and the
						// contract is skipped.
						if (mengeInRahmenCrteateArtikelPosition > rahmenVertragPosition.MengeBasis)
						{
							mengeInRahmenCrteateArtikelPosition = Math.Floor((rahmenVertragPosition.MengeBasis + item.GebindeBasisME.GetValueOrDefault() - 1) / item.GebindeBasisME.GetValueOrDefault()) * item.GebindeBasisME.GetValueOrDefault();
							if (mengeInRahmenCrteateArtikelPosition > rahmenVertragPosition.MengeBasis)
								mengeInRahmenCrteateArtikelPosition -= item.GebindeBasisME.GetValueOrDefault();
							if (mengeInRahmenCrteateArtikelPosition <= 0)
								continue;
						}
						else
						{
							// Need fits within the contract rest: round up to whole packs, then
							// step back one pack if that overshoots the rest.
							mengeInRahmenCrteateArtikelPosition = Math.Floor((mengeInRahmenCrteateArtikelPosition + item.GebindeBasisME.GetValueOrDefault() - 1) / item.GebindeBasisME.GetValueOrDefault()) * item.GebindeBasisME.GetValueOrDefault();
							if (mengeInRahmenCrteateArtikelPosition > rahmenVertragPosition.MengeBasis)
								mengeInRahmenCrteateArtikelPosition -= item.GebindeBasisME.GetValueOrDefault();
							if (mengeInRahmenCrteateArtikelPosition <= 0)
								continue;
						}
					}

					// The contract handles are set only after GetBelegPosition returns, so the
					// contract price, the manual price flag and the texts below override what that
					// method set.
					BelegPosition bpRahmen = GetBelegPosition(beleg, item, mengeInRahmenCrteateArtikelPosition, standort);
					beleg.Positionen.Add(bpRahmen);
					bpRahmen.RahmenvertragsHandle = rahmenVertragPosition.RahmenId;
					bpRahmen.RahmenvertragPositionsHandle = rahmenVertragPosition.RahmenPosId;
					bpRahmen.Einzelpreis = rahmenVertragPosition.Rahmenvertrag.Rahmenpreis.GetValueOrDefault();
					bpRahmen.IstEinzelpreisManuell = true;
					// The contract discount replaces the position discount only when the
					// USER_Rabatt field exists and is positive.
					if (rahmenVertragPosition.Rahmenvertrag.UserDefinedFields.Contains("USER_Rabatt"))
					{
						decimal rahmenVertragRabatt = Renlarex.Core.Tools.ConversionHelper.ToDecimal(rahmenVertragPosition.Rahmenvertrag.UserDefinedFields["USER_Rabatt"].Value);
						if (rahmenVertragRabatt > 0)
							bpRahmen.Rabatt = rahmenVertragRabatt;
					}

					bpRahmen.Dimensionstext = rahmenVertragPosition.Rahmenvertrag.Dimensionstext;
					bpRahmen.DimensionstextHtml = rahmenVertragPosition.Rahmenvertrag.DimensionstextHTML;
					bpRahmen.DimensionstextRtf = rahmenVertragPosition.Rahmenvertrag.DimensionstextRTF;
					bpRahmen.Langtext = rahmenVertragPosition.Rahmenvertrag.Langtext;
					bpRahmen.LangtextHtml = rahmenVertragPosition.Rahmenvertrag.LangtextHTML;
					bpRahmen.LangtextRtf = rahmenVertragPosition.Rahmenvertrag.LangtextRTF;
					//   'Vorgangsreferenz' für WWS Belege
					belnetor.Sage100.Integration.Telrirel.BelegPositionExt.UpdateVorgangsReferenzen(bpRahmen);

					bpRahmen.Calculate();

					// The remainder goes on to the next contract. Rounding up can drive menge
					// below zero: 23 rounded to 30 leaves -7, which stops the loop and suppresses
					// the position without a contract.
					menge -= mengeInRahmenCrteateArtikelPosition;
					if (menge <= 0)
						break;
				}
			}
			else if (beleg.IstRavStammdatenBelegart())
			{
				// For Rahmenvertrag master data the quantity is always DisponierenRahmen, whatever
				// _formular says.
				menge = item.DisponierenRahmen.GetValueOrDefault();
			}

			// This position carries whatever no contract covered, or the whole quantity when no
			// contract was used.
			if (menge > 0) //Bestellung ohne Rahmenverrag
			{
				BelegPosition bpOhneRahmen = GetBelegPosition(beleg, item, menge, standort);
				beleg.Positionen.Add(bpOhneRahmen);
				bpOhneRahmen.Calculate();
			}
		}

		/// <summary>
		/// Builds an article position for the item with the given base quantity and links it to the
		/// item for Executing.
		/// </summary>
		private BelegPosition GetBelegPosition(Beleg beleg, DisArtikelStatistikBenutzer item, decimal mengeBasis, belnetor.Sage100.Integration.Standort.Data.Standort standort)
		{
			BelegPosition belegPosition = new BelegPosition(beleg);
			belegPosition.Initialize(Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel);
			belegPosition.SetArtikel(item.Artikelnummer, item.AuspraegungID);

			belegPosition.MengeBasis = mengeBasis;
			belegPosition.RefreshMenge(true, 0);

			// A storage place is set only if the Standort lists this article and variant with a
			// positive PlatzID; the first such entry is used.
			if (standort.Artikel.Exists(a => a.Artikelnummer == item.Artikelnummer && a.AuspraegungID == item.AuspraegungID && a.PlatzID > 0))
			{
				StandortArtikel standortArtikel = standort.Artikel.FirstOrDefault(a => a.Artikelnummer == item.Artikelnummer && a.AuspraegungID == item.AuspraegungID && a.PlatzID > 0);
				string platzRef = LagerData.LagerplatzToKurzbezeichnung(Man, standortArtikel.PlatzID.GetValueOrDefault());
				belegPosition.SetLagerplatz(standortArtikel.PlatzID.GetValueOrDefault(), platzRef);
			}

			// Prices from the dispo item apply only to positions without a contract handle.
			if (belegPosition.RahmenvertragsHandle <= 0) //Bestellung ohne Rahmenverrag
			{
				// These reads use .Value, so a null price or discount throws
				// InvalidOperationException and stops Prepare.
				decimal einzelpreis = item.EinzelpreisBasisME.Value;
				decimal einzelpreisEkMe = item.EinzelpreisEKME.Value;
				decimal rabatt = item.Rabatt.Value;
				int preiseinheit = item.PreiseinheitEK.Value;
				decimal mengeEk = item.Disponieren.GetValueOrDefault() / item.UmrechnungsfaktorEK.Value;
				if (beleg.IstRavStammdatenBelegart() || _formular == "Rahmenvertrag")
					mengeEk = item.DisponierenRahmen.GetValueOrDefault() / item.UmrechnungsfaktorEK.Value;

				if (beleg.IstRavStammdatenBelegart())
					einzelpreis = item.RAVEinzelpreis.GetValueOrDefault();

				// The price follows the position's quantity type: a price per base unit for
				// Basismenge and a price per EK unit for Einkaufsmenge. Any other type keeps the
				// price it already has.
				if (belegPosition.Mengenart == Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.Basismenge)
				{
					belegPosition.Einzelpreis = einzelpreis;
				}
				else if (belegPosition.Mengenart == Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.Einkaufsmenge)
				{
					belegPosition.Einzelpreis = einzelpreisEkMe;
				}
				belegPosition.Rabatt = rabatt;
				belegPosition.IstEinzelpreisManuell = true;
			}
			// Rahmenvertrag master data use the first planned date instead of the delivery date.
			belegPosition.Liefertermin = item.Liefertermin.GetValueOrDefault();
			// Rahmenvertrag-Stammdaten-Belege (ohne Anpreis) übersteuern Datenfelder für Rahmenvertrag
			if (beleg.IstRavStammdatenBelegart())
				belegPosition.Liefertermin = item.RahmenvertragErsterPlantermin.GetValueOrDefault();

			// Free-text positions never receive this link, so Executing skips them when resetting
			// items.
			SetRefItem(belegPosition.GARRITIXProperties, item);

			return belegPosition;
		}

		protected override void Executing()
		{
			// Each cached Beleg is finished and saved on its own; a Beleg that fails to save does
			// not stop the others.
			foreach (Beleg belegInProzess in _abfBelege.Values)
			{
				// The header delivery date comes from the first article position; without one, the
				// existing header date is kept.
				BelegPosition pos = belegInProzess.Positionen.FirstOrDefault(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel);
				if (pos != null)
					belegInProzess.Liefertermin = pos.Liefertermin;

				// The header and article weeks are DIN 1355 calendar weeks of the delivery date,
				// converted with ToInt32.
				belegInProzess.Lieferwoche = Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(belegInProzess.Liefertermin).ToInt32;
				foreach (var pos1 in belegInProzess.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel))
				{
					pos1.Lieferwoche = Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(pos1.Liefertermin).ToInt32;
					pos1.LieferwocheLoad = Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(pos1.Liefertermin).ToInt32;
				}

				// Positions are renumbered and the whole Beleg is recalculated once all positions
				// exist, before saving.
				belegInProzess.Renumber();
				belegInProzess.Calculate(true);

				belnetor.Shared.Tools.ReflectionHelper.SetFieldValue(belegInProzess, "_isDataService", true);
				// A false result does not throw, so the base transaction still commits the Belege
				// that did save.
				if (belegInProzess.Save(true))
				{
					foreach (BelegPosition belegPosInProzess in belegInProzess.Positionen)
					{
						// One item can be linked to several positions when contracts split it.
						// Later passes run after its quantities have been reset to zero, so they
						// subtract nothing from the Dispostapel.
						DisArtikelStatistikBenutzer dispoItemInProzess = GetRefItem(belegPosInProzess.GARRITIXProperties);
						if (dispoItemInProzess != null)
						{
							// This must run before the reset below, because it reads Disponieren
							// or DisponierenRahmen.
							RefreshDispostapel(dispoItemInProzess);

							dispoItemInProzess.Disponieren = 0;
							if (belegInProzess.IstRavStammdatenBelegart() || _formular == "Rahmenvertrag")
							{
								dispoItemInProzess.DisponierenRahmen = 0;
							}
							dispoItemInProzess.Bearbeitet = true;
						}
					}

					// Each Beleg that saves gets one result entry, with its Handle as HauptId.
					DisponierenResultItem result = new DisponierenResultItem();
					result.Benutzer = Man.Benutzer.Name;
					result.Datum = DateTime.Now;
					result.DispoTyp = DisponierenResultTyp.Bestellung;
					result.HauptId = belegInProzess.Handle.ToString();
					result.Mandant = Man.Id;
					DisponierenResults.Add(result);
				}
				else
				{
					foreach (BelegPosition belegPos in belegInProzess.Positionen)
					{
						DisArtikelStatistikBenutzer dispoItem = GetRefItem(belegPos.GARRITIXProperties);
						if (dispoItem != null)
							dispoItem.Fehler = belegInProzess.Errors.GetDescriptionSummary();
					}
					// The Beleg errors are also copied into the engine's Errors so that callers
					// can see them.
					belegInProzess.Errors.CopyTo(Errors);
				}
				
			}
		}

		private void RefreshDispostapel(DisArtikelStatistikBenutzer item)
		{
			// This runs only when the item names Dispostapel ids and has a positive
			// DispostapelMenge; the ids are ';'-separated, so "12;15" loads two stacks.
			if (!string.IsNullOrWhiteSpace(item.Dispostapel) && item.DispostapelMenge > 0)
			{
				List<string> dispostapels = item.Dispostapel.Split(';').ToList();
				foreach (string dispostapelString in dispostapels)
				{
					DispostapelItem dispostapel = DispostapelHelper.LoadDispostapel(Man, dispostapelString);
					if (dispostapel == null)
						throw new System.Exception("Fehler beim Laden des Dispostapels");
					if (dispostapel.USER_Standort != item.Standort)
						continue;

					if (!dispostapel.Positionen.Exists(p => p.Artikelnummer == item.Artikelnummer && p.AuspraegungId == item.AuspraegungID))
						continue;

					foreach (DispostapelPositionItem dispostapelPosition in dispostapel.Positionen.Where(p => p.Artikelnummer == item.Artikelnummer && p.AuspraegungId == item.AuspraegungID).ToList())
					{
						// Every matching position is reduced by the full ordered quantity; the
						// quantity is not shared among them.
						decimal menge = item.Disponieren.GetValueOrDefault();
						if (_formular == "Rahmenvertrag")
							menge = item.DisponierenRahmen.GetValueOrDefault();

						// A position holding 50 with an order of 30 keeps 20, and Menge drops by
						// 30 divided by the EK factor. With only 20 against 30, both values go to
						// 0.
						if (dispostapelPosition.MengeBasis >= menge)
						{
							dispostapelPosition.MengeBasis -= menge;
							dispostapelPosition.Menge -= menge / item.UmrechnungsfaktorEK.GetValueOrDefault();
						}
						else
						{
							dispostapelPosition.MengeBasis = 0;
							dispostapelPosition.Menge = 0;
						}
					}
					// A stack is saved only if at least one position matched, because the earlier
					// checks skip the others.
					DispostapelHelper.SaveDispostapel(Man, dispostapel);
				}
			}
		}
	}
}
