using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Feiertage.BusinessLogic;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Properties;
using Enums = belnetor.Sage100.Wawi.Verfuegbarkeit.Enums;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Data.Entities.Pps;
using Renlarex.OfficeLine.Data.Entities.Pps.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Tool;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Tools;
using Renlarex.OfficeLine.Utilities;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.Core;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.UI {
	public class VerfuegbarkeitUi {
		readonly Mandant _man;
		ApplicationStateInfo _errors;
		readonly bool _nachlieferungKunde;
		readonly bool _manualCall;
		Enums.BelegCheckMode? _checkMode;

		public BelegPositionCollection BelegPositionenZubehoer(BelegPosition belPos) {
			if (!belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitZubehoerArtikel"))
				return new BelegPositionCollection();

			return (BelegPositionCollection)belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitZubehoerArtikel"];
		}

		public ApplicationStateInfo Errors {
			get {
				return _errors ?? (_errors = new ApplicationStateInfo());
			}
		}

		public bool NachlieferungKunde {
			get {
				return _nachlieferungKunde;
			}
		}

		public bool ManualCall {
			get {
				return _manualCall;
			}
		}

		public Enums.BelegCheckMode CheckMode {
			get {
				// Manual calls always report mode 4; without an explicit mode the default is 3;
				// otherwise the value set by the setter or the second constructor is used.
				return (Enums.BelegCheckMode)(_manualCall ? 4 : !_checkMode.HasValue ? 3 : (int)_checkMode.GetValueOrDefault());
			}
			set {
				_checkMode = value;
			}
		}

		public VerfuegbarkeitUi(Mandant man, BelegPosition belPos, bool manualCall) {
			_man = man;
			_errors = new ApplicationStateInfo();
			_manualCall = manualCall;

			if (belPos.Positionstyp != Positionstyp.Artikel || String.IsNullOrEmpty(belPos.Artikelnummer))
				return;
			if (belPos.ArtikelItem(man) == null)
				return;

			// These flags are copied into the position properties so the static checks below can
			// read them without an article lookup.
			belPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelBestellArtikel"] = belPos.ArtikelItem(man).IstBestellartikel.ToInt16();
			belPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelFertigungArtikel"] = belPos.ArtikelItem(man).IstFertigungsartikel.ToInt16();
			belPos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitArtikelNachlieferung"] = belPos.ArtikelItem(man).UserDefinedFields[UserDefinedArtikelFields.USER_Nachlieferung.ToString()].Value.ToInt16();

			KontokorrentItem kontokorrent = EntityData.GetKontokorrentItem(_man, belPos.Parent.A0Konto);
			// A missing account entry yields false, so without a customer record no partial
			// delivery is allowed.
			_nachlieferungKunde = ConversionHelper.ToBoolean(kontokorrent?.UserDefinedFields[UserDefinedKontokorrentFields.USER_Teilmengenlieferung.ToString()].Value);

			belPos.RefreshLiefertermin(_man);

			InitZubehoerPositionen(belPos);
		}

		public VerfuegbarkeitUi(Mandant man, BelegPosition belPos, bool manualCall, Enums.BelegCheckMode? checkMode)
			: this(man, belPos, manualCall) {
			_checkMode = checkMode;
		}

		/// <summary>
		/// Prüft auf Nachlieferung Artikel
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		/// <returns></returns>
		public static bool NachlieferungArtikel(BelegPosition belPos) {
			if (!belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitArtikelNachlieferung"))
				return false;
			return belPos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitArtikelNachlieferung"].ToBoolean();
		}

		/// <summary>
		/// Prüft auf Bestellartikel
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		/// <returns></returns>
		public static bool Bestellartikel(BelegPosition belPos) {
			if (!belPos.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitArtikelBestellArtikel"))
				return false;
			return belPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelBestellArtikel"].ToBoolean();
		}

		/// <summary>
		/// Prüft auf Fertigungsartikel
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		/// <returns></returns>
		public static bool Fertigungsartikel(BelegPosition belPos) {
			if (!belPos.GARRITIXProperties.ExistParameter("BelnetorVerfuegbarkeitArtikelFertigungArtikel"))
				return false;
			return belPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelFertigungArtikel"].ToBoolean();
		}

		public bool OneChargePossible(BelegPosition belPos) {
			var verMgr = belPos.Parent.GetVerfuegbarkeitManager(_man, belPos.ChargenPflicht, ManualCall, CheckMode);
			if (verMgr == null)
				return false;

			// überprüfung bei analyse
			return verMgr.OneChargePossible && belPos.ChargenPflicht.IsTrue(BelegPositionChargenpflicht.OmoChargAnalyse);
		}


		/// <summary>
		/// Validiert die Verfügbarkeit und den Bestand .
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		/// <returns>true = ok, false= nicht ok</returns>
		/// <remarks>Aufrufzeitpunkt im Beleg: Position übernehmen - vor letzten validierung</remarks>
		public bool ValidateVerfuegbarkeitBestandMenge(BelegPosition belPos) {
			return ValidateVerfuegbarkeitBestand(belPos, true);
		}

		/// <summary>
		/// Validiert die Verfügbarkeit und den Bestand .
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		/// <param name="fullCheck">gibt an, ob Validierung anhand der Menge oder nur aus Wechsel des Artikels / Menge erfolgt.</param>
		/// <returns>true = ok, false= nicht ok</returns>
		/// <remarks>Aufrufzeitpunkt im Beleg: Position übernehmen - vor letzten validierung</remarks>
		public bool ValidateVerfuegbarkeitBestandMenge(BelegPosition belPos, bool fullCheck) {
			return ValidateVerfuegbarkeitBestand(belPos, fullCheck);
		}

		/// <summary>
		/// Ermittelt die Artikelbestände eines Artikels und zeigt diese im Bildschirm an.
		/// Implementiert einen Add-Report in der alten Architektur.
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		/// <remarks>
		/// Die Methodensignatur muss mit dem Baustein in der Beleg-Erfassung aktualisiert werden -> es wird ein Objekt mit der Kennzeichnung VerfuegbarkeitReporting benötigt
		///</remarks> 
		public ArtikelBestandCollection ShowVerfuegbarkeitBestand(BelegPosition belPos) {
			if (belPos.Positionstyp != Positionstyp.Artikel || String.IsNullOrEmpty(belPos.Artikelnummer))
				return new ArtikelBestandCollection();

			var verMgr = belPos.Parent.GetVerfuegbarkeitManager(_man, belPos.ChargenPflicht, ManualCall, CheckMode);
			if (verMgr == null)
				return new ArtikelBestandCollection();

			return verMgr.GetArtikelBestand(_man, belPos).ToIncreasingList();
		}

		/// <summary>
		/// Fragt die Annahmeschlussdaten ab. Dazu muss der Bestand in der Stückliste ermittelt und mit dem Vorhandenen vergleichen werden.
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		/// <returns></returns>
		public Artikelbestand AnnahmeschlussData(BelegPosition belPos) {
			if (belPos.Positionstyp != Positionstyp.Artikel || String.IsNullOrEmpty(belPos.Artikelnummer))
				return null;

			// Wenn der Parameter 'Bestellbarkeit prüfen' auf 'Nein' steht > Abfrage nicht durchführen
			if (ConversionHelper.ToInt16(_man.PropertyManager.GetValue(250204121)) == 0)
				return null;

			// Only order, production or order bill-of-material articles have a cutoff date.
			if (!Bestellartikel(belPos) && !Fertigungsartikel(belPos) && belPos.Stuecklistentyp != Stuecklistentyp.Bestellstueckliste)
				return null;

			var verMgr = belPos.Parent.GetVerfuegbarkeitManager(_man, belPos.ChargenPflicht, ManualCall, CheckMode);
			if (verMgr == null)
				return null;

			var artStru = verMgr.ArtikelStructure(_man, belPos.ArtikelItem(_man), belPos.AuspraegungsHandle, PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(_man, belPos.Artikelnummer, belPos.AuspraegungsHandle, belPos.Parent.A0Konto, null), belPos.Standort(), belPos.Liefertermin);

			var ab = new Artikelbestand {
				Artikelnummer = belPos.Artikelnummer,
				AuspraegungId = belPos.AuspraegungsHandle,
				AvailableBestand = 0,
				AvailableBestandLoaded = 0,
				ProducibleBestand = belPos.MengeBasis
			};

			// The longest resource production time is added to the article's own production days;
			// with no resources it adds 0.
			short maxProdRes = 0;
			if (artStru.Ressourcen.Count > 0)
				maxProdRes = artStru.Ressourcen.Max(x => x.ProductionDays);


			// Example: 3 production days plus a longest resource of 2 gives 5 working days counted
			// from the cutoff date.
			int prodTime = artStru.ProductionDays + maxProdRes;

			FeiertagManager feiertagManager = new FeiertagManager(_man);
			ab.Datum = feiertagManager.GetValidDatum(
				Annahmeschlussdatum(belPos, DateTime.Now.Date).AddWorkingDays(_man, prodTime),
				prodTime,
				1);

			return ab;
		}
		/// <summary>
		/// Aufteilung einer Beleg-Position.
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		/// <returns></returns>
		public BelegPosition SplitBelegPosition(BelegPosition belPos) {
			if (belPos.Positionstyp != Positionstyp.Artikel || String.IsNullOrEmpty(belPos.Artikelnummer))
				return null;

			if (!_man.PropertyManager.GetValue(250204122).ToBoolean())
				return null;

			if (!_nachlieferungKunde)
				return null;

			if (!NachlieferungArtikel(belPos))
				return null;

			var verMgr = belPos.Parent.GetVerfuegbarkeitManager(_man, belPos.ChargenPflicht, ManualCall, CheckMode);
			if (verMgr == null)
				return null;

			var bestList = verMgr.GetArtikelBestand(_man, belPos);

			decimal availableBestand = bestList.VerfuegbarMenge(belPos.Liefertermin.Date, OneChargePossible(belPos));

			// No split when nothing is available or stock already covers the whole quantity; only
			// a partial shortage yields two positions.
			if (availableBestand <= 0 || (belPos.MengeBasis <= availableBestand))
				return null;

			List<BelegPosition> listNewPos;

			// Backorder berechnen (Menge = gesamte Menge - Verfügbarmenge)
			decimal backMenge = belPos.MengeBasis - availableBestand;
			listNewPos = belPos.Split(_man, backMenge);

			for (int i = belPos.Parent.Positionen.Count - 1; i >= 0; i--) {
				if (belPos.Parent.Positionen[i] != belPos)
					continue;
				// A position with a handle is already stored, so it has to go into the delete
				// collection rather than just out of the list.
				if (belPos.Handle > 0) {
					int count = belPos.Parent.Positionen.Count();
					belPos.Parent.Positionen.RemoveAndAddToDeleteCollection(belPos.CollectionKey);
					// If the count did not drop, the first key did not match; the key without the
					// new handle is then tried so the stored row is deleted too.
					if (count == belPos.Parent.Positionen.Count) // Position ursprünglich nicht neu => löschen der Position (Delta löschen)
						belPos.Parent.Positionen.RemoveAndAddToDeleteCollection(belPos.CollectionKeyWithoutNewHandle);
				}
				else
					belPos.Parent.Positionen.RemoveAt(i);
				// Both halves are calculated before insertion so the document total computed below
				// sees their amounts.
				listNewPos[0].Calculate();
				listNewPos[1].Calculate();

				// Index 0 or the end of the collection is passed as -1; the two halves are then
				// inserted at the position Insert uses for -1 instead of at i and i + 1.
				int pos1 = (i == 0 || i == belPos.Parent.Positionen.Count ? -1 : i);
				int pos2 = (pos1 >= 0 ? pos1 + 1 : pos1);
				belPos.Parent.Positionen.Insert(listNewPos[0], pos1, false);
				belPos.Parent.Positionen.Insert(listNewPos[1], pos2, false);
				break;
			}

			belPos.Parent.Calculate(false);
			belPos.Parent.GarritixProperties.ShortValues["abaRefreshBelegerfassung"] = ConversionHelper.ToDBBoolean(true);

			// ... die zweite zurückgeben (als Backorder)
			belPos = listNewPos[1]; // aktuelle Referenz neu hinterlegen

			return belPos;
		}

		/// <summary>
		/// Schaut, ob ein Infotext zurückgegeben werden kann.
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		/// <returns></returns>
		public string Infotext(BelegPosition belPos) {
			// A stored special info text takes priority and stops the lookup of a new one.
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitInfotextSpezial") && !String.IsNullOrEmpty(belPos.GARRITIXProperties.StringValues["abaVerfuegbarkeitInfotextSpezial"]))
				return belPos.GARRITIXProperties.StringValues["abaVerfuegbarkeitInfotextSpezial"].ToString();

			var infotext = Verfuegbarkeit.Helpers.BelegHelper.GetSpecialInfotext(_man, belPos);
			if (!string.IsNullOrWhiteSpace(infotext)) {
				belPos.GARRITIXProperties.StringValues["abaVerfuegbarkeitInfotextSpezial"] = infotext;
				return infotext;
			}

			if (OneChargePossible(belPos))
				return Resources.InfoTextVKBelegPosChargenrein;

			// Split positions are marked by a flag in the position properties.
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitSplittedPos") &&
				belPos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitSplittedPos"] == ConversionHelper.ToDBBoolean(true))
				return Resources.InfoTextVkBelegPosSplitPos;

			if (!string.IsNullOrWhiteSpace(ChargenBestandData.ChargenKundenAnalysenSelectClause(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, belPos.ArtikelItem(_man), belPos.AuspraegungsHandle, belPos.Parent.A0Konto)))
				return Resources.InfoTextVkBelegPosAnaMerkmaleKto;

			return String.Empty;
		}

		public bool SetLiefertermin(BelegPosition belPos, DateTime abDatum) {
			if (!SetLieferterminIntern(belPos, abDatum))
				return false;

			//Zubehöe überarbeiten
			foreach (BelegPosition pos in BelegPositionenZubehoer(belPos)) {
				if (!SetLieferterminIntern(pos, abDatum))
					return false;
			}

			return true;
		}

		public void SetLiefertermin(BelegPosition belPos) {
			belPos.RefreshLiefertermin(_man);

			//Zubehöe überarbeiten
			foreach (BelegPosition pos in BelegPositionenZubehoer(belPos))
				pos.RefreshLiefertermin(_man);
		}

		bool SetLieferterminIntern(BelegPosition belPos, DateTime abDatum) {
			// Parameter value 0 turns date shifting off, for the main position and for every
			// accessory line.
			if (_man.PropertyManager.GetValue(250204103).ToInt16() == 0)
				return false;

			var verMgr = belPos.Parent.GetVerfuegbarkeitManager(_man, belPos.ChargenPflicht, ManualCall, CheckMode);
			if (verMgr == null)
				return false;

			var bestList = verMgr.GetArtikelBestand(_man, belPos);
			// The first stock entry whose available amount equals the amount at abDatum marks the
			// starting point; only later entries are searched.
			var tmp = bestList.FirstOrDefault(y => y.AvailableBestand == bestList.GetAvailableBestand(abDatum));
			if (tmp == null)
				return false;

			var list = bestList.Where(x => x.Datum > tmp.Datum).ToList();
			if (list.Count <= 0)
				return false;

			// Takes the first later entry that covers the full base quantity and is not before
			// abDatum; its date becomes the delivery date.
			var res = list.Find(x => x.AvailableBestand >= belPos.MengeBasis && x.Datum.Date >= abDatum.Date);
			if (res == null)
				return false;

			belPos.SetLiefertermin(res.Datum.Date);
			return true;
		}


		public void RefreshBelegPosition(BelegPosition belPos, Bestand.Artikelbestand artBest) {
			decimal deltaMenge = 0.ToDecimal();
			var termin = belPos.Liefertermin.Date;

			if (artBest != null) {
				// The delivery date is only moved later, never earlier, by the stock entry's date.
				if (artBest.Datum.Date > belPos.Liefertermin)
					termin = artBest.Datum.Date;

				// Bei negativem Bestand => Nullmenge setzen
				if (artBest.AvailableBestandSum < 0) {
					SetNullmenge(belPos);
					return;
				}

				deltaMenge = artBest.AvailableBestandSum;

				// When one lot must cover the whole line, only the larger of stock or producible
				// amount counts, not their sum.
				if (OneChargePossible(belPos))
					deltaMenge = Math.Max(artBest.AvailableBestand, artBest.ProducibleBestand);
			}

			// The part that cannot be supplied is reported in the position note before the
			// quantity is reduced.
			var backOrderMenge = belPos.MengeBasis - deltaMenge;
			var artCalc = new ArtikelCalculator(belPos.UmrechnungsfaktorHandelME, belPos.MengeHandelNks);

			AddPosHinweisText(belPos, artCalc.CalculateMenge(backOrderMenge));

			// The quantity is only ever lowered to the available amount, never raised.
			if (belPos.MengeBasis > deltaMenge)
				belPos.SetMengeBasisAndCalculate(deltaMenge);

			if (termin != belPos.Liefertermin.Date)
				belPos.SetLiefertermin(termin);

			belPos.UpdateVorgangsReferenzen(); // Wegen Wiederholung der Identifizierung der Belegerfasser muss ein Verfügbarkeitsobjekt gesetzt werden.
		}

		/// <summary>
		/// Löscht die Belegposition und hängt eine Artikelposition an, bei einem DAO-Vorgang muss die Position zur Löschung markiert werden, weshalb ein weiterer Eintrag in der Collection benötigt wird.
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		public void DeleteBelegPosition(BelegPosition belPos) {
			//Hack: um auf der richtigen Position innerhalb des XML-Files zu bleiben, darf der Reihenfolge nicht geändert werden => delete + add in default-collection
			bool oldBeleg = _man.PropertyManager.PropertiesAllUsers.BelegerfassungAltNeu != 0;
			if (oldBeleg) {
				// in der alten Belegerfassung muss die Anzahl der Positionen innerhalb des Vorgangs beibehalten werden

				// wenn Position Selektiert -> bei nachfolgender Positionserfassung neu selektieren über Positionsnummer da nur diese im Client bekannt ist
				int posSelectPosNr = -1;
				// The selected position is identified by its 1-based place in the list, since the
				// client only knows the position number.
				if (belPos.Bag.ExistParameter("IsSelected") && belPos.Bag.ShortValues["IsSelected"].ToBoolean()) {
					int posCount = 0;
					foreach (BelegPosition existingPos in belPos.Parent.Positionen) {
						posCount++;
						if (belPos.CollectionKey == existingPos.CollectionKey && belPos.CollectionKeyWithoutNewHandle == existingPos.CollectionKeyWithoutNewHandle) {
							posSelectPosNr = posCount;
							break;
						}
					}
				}

				TraceLog.Logger.Information("belnetor Verfügbarkeit: Neue Artikelposition einfügen.");
				var pos = new BelegPosition(belPos.Parent);
				if (pos.Initialize(Positionstyp.Artikel)) {
					pos.DataServiceTransfer.CheckErsatzArtikel = true;
					pos.Bag.ShortValues["IsSelected"] = -1; // gilt für Last-/Direktmarge
					pos.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
					// In the old entry form a blank article line takes the place of the deleted
					// one so the number of positions stays the same.
					belPos.Parent.Positionen.InsertWithoutNewHandle(pos, posSelectPosNr, true);
				}
			}

			TraceLog.Logger.Information("belnetor Verfügbarkeit: Position " + belPos.Positionsnummer + " löschen.");
			DeleteBelegPositionIntern(belPos);

			//Zubehöe überarbeiten
			var listZubehör = BelegPositionenZubehoer(belPos);
			// Iterating backwards lets the accessory list shrink while its entries are removed.
			for (int i = listZubehör.Count - 1; i >= 0; i--) {
				var current = listZubehör[i];
				DeleteBelegPositionIntern(current);

				// zubehörliste updaten
				listZubehör.RemoveAt(i);
			}

			// An accessory line also has to be removed from its main position's accessory list, or
			// it would be deleted again later.
			if (!belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitBelegPosMain"))
				return;
			// löschen poszubehör bei Ansteuerung der Aufteilungslogik mit Zubehör
			var belPosMain = (BelegPosition)belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitBelegPosMain"];
			var listZubehörMain = BelegPositionenZubehoer(belPosMain);
			if (listZubehörMain.Contains(belPos))
				listZubehörMain.Remove(belPos);
		}

		void DeleteBelegPositionIntern(BelegPosition belPos) {
			var beleg = belPos.Parent;
			//Position mit dem gleichen CollectionKey suchen
			for (int i = beleg.Positionen.Count - 1; i >= 0; i--) {
				if (beleg.Positionen[i] != belPos)
					continue;
				if (belPos.Handle > 0)
					beleg.Positionen.RemoveAndAddToDeleteCollection(beleg.Positionen[i].CollectionKey);
				else
					beleg.Positionen.RemoveAt(i);
			}
			beleg.Calculate(false);

		}

		/// <summary>
		/// Setzt die Menge der Position und ihrer Zubehörpositionen auf null.
		/// </summary>
		/// <param name="belPos">The bel pos.</param>
		public void SetNullmenge(BelegPosition belPos) {
			SetNullmengeIntern(belPos);

			//Zubehöe überarbeiten
			foreach (BelegPosition pos in BelegPositionenZubehoer(belPos))
				SetNullmengeIntern(pos);
		}

		void SetNullmengeIntern(BelegPosition belPos) {
			decimal umrechFaktor = 1;
			// The base quantity is converted back into the unit the line was entered in, so the
			// note shows the removed amount in that unit; any other unit type keeps factor 1.
			switch (belPos.Mengenart) {
				case ArtikelMengenart.HandelsEinheit:
					umrechFaktor = belPos.UmrechnungsfaktorHandelME;
					break;
				case ArtikelMengenart.VerpackungsEinheit:
					umrechFaktor = belPos.UmrechnungsfaktorHandelME * belPos.VKUmrechnungsfaktorVerpackungsME;
					break;
			}

			var artCalc = new ArtikelCalculator(umrechFaktor, belPos.MengeHandelNks);

			// The note must be written from MengeBasis before ResetMenge clears it.
			AddPosHinweisText(belPos, artCalc.CalculateMenge(belPos.MengeBasis));

			belPos.ResetMenge();
			belPos.Calculate();

			belPos.UpdateVorgangsReferenzen(); // Wegen Wiederholung der Identifizierung der Belegerfasser muss ein Verfügbarkeitsobjekt gesetzt werden.
		}


		public void AddPosHinweisText(BelegPosition belPos, decimal menge) {
			if (belPos.Parent.Belegart.UserProperties(_man)[UserDefinedBelegartFields.USER_VerfuegbarkeitHinweistext.ToString()].Value.ToInt16() == 1)
				belPos.AddPosHinweisText(_man, menge);
		}

		public void CreateBedarfsdecker(BelegPosition belPos, Enums.BedarfsdeckerModus bedarfsdeckerModus, bool isRequest) {
			// Um erneutes Anlegen bei erneuten Prüfungen zu vermeiden, vorhandene Bedarfsdecker löschen
			BedarfsdeckerManager.ClearBedarfsdecker(belPos, true);

			BedarfsdeckerManager.CreateBedarfsdecker(_man, belPos, bedarfsdeckerModus, isRequest);

			// The delivery date follows the date of the new demand coverage.
			if (belPos.Liefertermin != belPos.BedarfsdeckerLiefertermin())
				belPos.SetLiefertermin(belPos.BedarfsdeckerLiefertermin());
		}

		/// <summary>
		/// Set Bedarfsdeckereintrag vorhanden
		/// </summary>
		/// <param name="belPos">Beleg-Position</param>
		/// <returns></returns>
		public bool HatBedarfsdecker(BelegPosition belPos) {
			if (BedarfsdeckerManager.HatBedarfsDeckerRequest(belPos))
				return true;
			return BedarfsDeckerRefData.HatBedarfsdecker(_man, belPos);
		}

		bool ValidateVerfuegbarkeitBestand(BelegPosition belPos, bool fullCheck) {
			_errors = new ApplicationStateInfo();

			if (belPos.Positionstyp != Positionstyp.Artikel || String.IsNullOrEmpty(belPos.Artikelnummer))
				return true;

			// Wenn's einen Bedarfsdecker gibt, ist alles in Ordnung
			if (HatBedarfsdecker(belPos))
				return true;

			belPos.ResetPosHinweisText();

			if (!belPos.HatLagerfuehrung && belPos.Stuecklistentyp != Stuecklistentyp.Bestellstueckliste)
				return true;

			// An order bill of material with no components has nothing to check.
			if (belPos.Stuecklistentyp == Stuecklistentyp.Bestellstueckliste && !belPos.Stueckliste.Any())
				return true;

			if (belPos.MengeBasis <= 0)
				return true;

			var verMgr = belPos.Parent.GetVerfuegbarkeitManager(_man, belPos.ChargenPflicht, ManualCall, CheckMode);
			// The dummy manager means no availability check applies to this document.
			if (verMgr == null || verMgr.GetType() == typeof(AbfVerfuegbarkeitManagerManagerDummy))
				return true;

			// Without a full check only the early exits above apply; the stock quantity itself is
			// not tested.
			if (!fullCheck)
				return true; // z. B. wenn über Preisberechung aufgerufen wird, welcher nicht die Menge aktualisiert

			return ValidateVerfuegbarkeitBestandIntern(belPos, verMgr);
		}


		bool ValidateVerfuegbarkeitBestandIntern(BelegPosition belPos, IAbfVerfuegbarkeitManager verMgr) {
			if (verMgr == null)
				return true;

			// Bei den nachfolgenden Kundenn/FAs wird eine fiktive Meldung angezeigt ;-(
			bool kontokStatusOnlyShowInRefAll = BelegHelper.KontokorrentFaKundenbezogen(_man, belPos);

			ArtikelBestandCollection artBestand = verMgr.GetArtikelBestand(_man, belPos);
			// For customer-related orders an empty stock list still passes, so only the shared
			// message is shown.
			if (artBestand == null || (artBestand.Count == 0 && !kontokStatusOnlyShowInRefAll))
				return false;

			if (!ValidateOcDate(belPos))
				return false;

			if (!artBestand.IsVerfuegbar(belPos.MengeBasis, belPos.Liefertermin.Date, OneChargePossible(belPos)) && !kontokStatusOnlyShowInRefAll)
				return false;

			return true;
		}

		/// <summary>
		/// Berechnung des Datums
		/// </summary>
		/// <param name="belPos">Beleg-Position</param>
		/// <param name="termin">gewünschter Anliefertermin</param>
		/// <returns></returns>
		DateTime Annahmeschlussdatum(BelegPosition belPos, DateTime termin) {
			// Abfrage: Soll der Bestellartikel-Wochentag verwendet werden?
			short wochentag = _man.PropertyManager.GetValue(250204121).ToInt16();
			switch (wochentag) {
				case 0:
					return termin;
				case (short)AnnahmeschlussWochentag.ArtikelBestWt:
					wochentag = belPos.ArtikelItem(_man).UserDefinedFields[UserDefinedArtikelFields.USER_AnnahmeschlussWochentag.ToString()].Value.ToInt16();
					break;
			}

			// Covers an article field that is empty or zero when the weekday comes from the
			// article; the date is then left unchanged.
			if (wochentag <= 0) // sollt nicht passieren, aber zur Sicherheit
				return termin;

			// DayOfWeek counts Sunday as 0; mapping it to 7 gives a Monday=1..Sunday=7 scale to
			// compare with the configured weekday.
			short day = (short)termin.DayOfWeek;
			if (day == 0)
				day = 7;

			// Target weekday today or later this week: move forward by the difference, e.g.
			// Tuesday (2) with target Thursday (4) gives +2 days; same day gives +0.
			if (wochentag >= day) {
				//normal
				return termin.AddDays(wochentag - day);
			}
			else {
				// Am falschen Tag → am Folgetag ermitteln
				return termin.AddDays(7 - (day - wochentag));
			}
		}

		void InitZubehoerPositionen(BelegPosition belPos) {
			if (!belPos.VKZubehoerKennung.IsTrue(BelegPositionVKZubehoerKennung.Zubehoer))
				return;

			var posColl = new BelegPositionCollection();
			// Lines sharing the origin handle that are not themselves accessories are collected
			// and linked back to this position.
			foreach (BelegPosition pos in belPos.Parent.Positionen.Where(x => x.VKUrsprungsHandle == belPos.VKUrsprungsHandle && !x.VKZubehoerKennung.IsTrue(BelegPositionVKZubehoerKennung.Zubehoer))) {
				pos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitBelegPosMain"] = belPos;

				// Artikel Properties - Nachlieferung & Bestellartikel
				pos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelBestellArtikel"] = belPos.ArtikelItem(_man).IstBestellartikel.ToInt16();
				pos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitArtikelFertigungArtikel"] =
					belPos.ArtikelItem(_man).IstFertigungsartikel.ToInt16();
				pos.GARRITIXProperties.ShortValues["abaVerfuegbarkeitArtikelNachlieferung"] = belPos.ArtikelItem(_man).UserDefinedFields[UserDefinedArtikelFields.USER_Nachlieferung.ToString()].Value.ToInt16();

				posColl.AddWithoutNewHandle(pos);
			}
			// Main-Belegposition mitgeben
			belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitZubehoerArtikel"] = posColl;
		}

		bool ValidateOcDate(BelegPosition pos) {
			DateTime ocDatePosition;

			// Customers who accept partial deliveries skip the order confirmation date check.
			if (_nachlieferungKunde)
				return true;

			if (!ConversionHelper.ToBoolean(pos.Parent.Belegart.UserProperties(_man)[UserDefinedBelegartFields.USER_PruefeAuslieferungAb.ToString()].Value))
				return true;

			pos.RefreshOCDate(ConversionHelper.ToDateTime(pos.Parent.UserProperties[UserDefinedBelegFields.USER_OCDate.ToString()].Value));

			ocDatePosition = ConversionHelper.ToDateTime(pos.UserProperties[UserDefinedBelegpositionFields.USER_OCDate.ToString()].Value);
			// An invalid confirmation date, or one not later than the delivery date, needs no
			// check.
			if (!ocDatePosition.IsValidDate() || ocDatePosition.Date <= pos.Liefertermin.Date)
				return true;

			// The check fails only if another article line of the document is delivered before the
			// confirmation date; the reason is kept as a special info text.
			if (pos.Parent.Positionen.Any(p => p.Positionstyp == Positionstyp.Artikel && p.Liefertermin < ocDatePosition.Date && p != pos)) {
				pos.GARRITIXProperties.StringValues["abaVerfuegbarkeitInfotextSpezial"] = Resources.ErrArtikelHatOCDate;
				return false;
			}

			return true;
		}
	}
}
