/*
 * Collects pallet (Versandeinheit) movements against stock bookings, production feedbacks,
 * document positions or whole documents, and applies them to the master pallet data. Callers first
 * register movements as PaletteBewegung entries. Prepare then simulates the batch to find pallets
 * that move as a whole and replays each entry through SynchronizePalette. By the stock effect,
 * SynchronizePalette splits, reduces, adds to or relocates the master position, enqueues a
 * tracking event and links the pallet to its booking source. When a pallet sits on a different
 * place than a booking expects, correction transfer bookings are collected; they are saved
 * separately by ExecuteKorrekturLagerbuchungen, while Execute parses the tracking queue and writes
 * through the base class in one transaction on the client's main connection. Parent and child
 * pallets are kept consistent through a set of parent keys that decides whether a moved child
 * stays attached.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
	using belnetor.RENROZO;
	using belnetor.RENROZO.Chargen;
	using belnetor.RENROZO.Paletten;
	using belnetor.Sage100.Integration;
	using belnetor.Sage100.Integration.Telrirel;
	using belnetor.Sage100.Integration.Data;
	using belnetor.Sage100.Integration.Extensions;
	using belnetor.Sage100.Integration.Lager;
	using belnetor.Sage100.Integration.Logging;
	using belnetor.Sage100.Integration.Pps;
	using belnetor.Sage100.Integration.Reservierung;
	using belnetor.Shared;
	using belnetor.Shared.Data;
	using Renlarex.Core.Data;
	using Renlarex.Core.Tools;
	using Renlarex.OfficeLine.Data;
	using Renlarex.OfficeLine.Data.Entities.Main;
	using Renlarex.OfficeLine.Engine;
	using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
	using Renlarex.OfficeLine.Shared;
	using Renlarex.OfficeLine.Wawi.BelegEngine;
	using Renlarex.OfficeLine.Wawi.LagerEngine;
	using Renlarex.OfficeLine.Wawi.Tools;
	using Renlarex.Shared.Core;
	using ArtikelItem = belnetor.Shared.Data.ArtikelItem;
	using ChargeItem = belnetor.Shared.Data.ChargeItem;
	using SeriennummerItem = belnetor.Shared.Data.SeriennummerItem;
	using Lagerwirkung = belnetor.Shared.Lagerwirkung;
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Linq;
	using Renlarex.Shared.RealTimeData.Common;
	using Renlarex.OfficeLine.Data.Devices.Global;
	using Renlarex.OfficeLine.Data.Devices.Main;

	using Dapper;


	public class PalettenManager : PalettenManagerBase
	{
		/// <summary>
		/// Bewegungsart used both to load the behavior config for correction transfers and to
		/// create the correction bookings in PrepareUmbuchungPalette and AddKommPosition.
		/// </summary>
		const string PalettenCorrekturUmbuchungBewegungsart = "IU";
		/// <summary>
		/// Client context; every connection, transaction and client id passed to the base class and
		/// the data functions is taken from its MainDevice.
		/// </summary>
		readonly Mandant _man;
		/// <summary>
		/// CollectionKeys of parent pallets that are being moved together with their children;
		/// ProcessRemovePaletteFromVaterIfRequired keeps a child attached when its parent key is in
		/// here. Filled by AddVaterPaletteInProcess and not cleared within this class.
		/// </summary>
		readonly HashSet<string> _vaterPalettenInProcess;
		/// <summary>
		/// Paletten die durch Buchungen vollständig adressiert sind und die bereits Bewegungen aufweisen.
		/// Verarbeitung nach spezieller Logik.
		/// </summary>
		HashSet<string> _fullPalettenInProcess;
		/// <summary>
		/// Correction bookings waiting to be saved; PrepareUmbuchungPalette, AddKommPosition and
		/// CreateLagerbuchung add to it, SetBewegungsdatumKorrekturLagerbuchungen can redate the
		/// entries, and SaveKorrekturLagerbuchungen saves and empties it.
		/// </summary>
		readonly List<LagerplatzBuchungContainer> _korrekturLagerBuchungen;
		/// <summary>
		/// Created lazily by the Errors property, so it stays null until the first read.
		/// </summary>
		ApplicationStateInfo _errors;

		/// <summary>
		/// Hands the base class the client's real connection and transaction, the Betrieb number
		/// looked up for the client and turned into a string, and the application date. A null
		/// mitarbeiterNummer falls back to the client's own employee number.
		/// </summary>
		public PalettenManager(Mandant man, BehaviorConfig behaviorConfig, string mitarbeiterNummer = null, TrackingEventType? verursacherTyp = null,
			string verursacherTypDetaliert = null, long? verursacherId = null, string verursacherMaschineId = null)
			: base(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, behaviorConfig,
				PaletteDataFunctions.GetBetriebNummer(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id).ToString(),
				mitarbeiterNummer ?? man.GetMitarbeiternummer(), DateFunctions.AppDate, verursacherTyp, verursacherTypDetaliert, verursacherId, verursacherMaschineId)
		{
			_man = man;
			_vaterPalettenInProcess = new HashSet<string>();
			_fullPalettenInProcess = new HashSet<string>();
			_korrekturLagerBuchungen = new List<LagerplatzBuchungContainer>();
			PalettenBewegungen = new List<PaletteBewegung>();
		}

		#region Properties

		/// <summary>
		/// Movements registered since the last Prepare. The property is get-only, so the register
		/// methods add to this one list and Prepare replays and clears it.
		/// </summary>
		public List<PaletteBewegung> PalettenBewegungen
		{
			get;
		}

		/// <summary>
		/// Job under which SaveKorrekturLagerbuchungen stores correction bookings; when still null
		/// at save time a new job is created and kept, so later saves in the same manager reuse it.
		/// </summary>
		public LagerJob LagerJobKorrekturbuchungen
		{
			get;
			set;
		}

		/// <summary>
		/// Collects warnings from validation and exceptions from DeleteRueckmeldung; Delete stops
		/// at each step once anything is in here.
		/// </summary>
		public ApplicationStateInfo Errors
		{
			get
			{
				if (_errors == null)
					_errors = new ApplicationStateInfo();
				return _errors;
			}
		}

		/// <summary>
		/// Source-to-target position pairs recorded by SplitPaletteFlat, one entry per target
		/// position, each keyed by Versandeinheit, Belegjahr and StID.
		/// </summary>
		public List<PalettenKommissionierungMapping> PalettenKommissionierungMapping { get; private set; }

		#endregion Properties

		#region  VaterLogic

		/// <summary>
		/// Splits the quantity off into a new pallet and, for a positive target place, moves both
		/// the stored master of the new pallet and the returned position's parent there. A null
		/// target compares as not greater than zero, so the split pallet keeps its place.
		/// </summary>
		PalettePosItem SplitPalettePos(PalettePosItem palPosStamm, MengePositionItem menge, int? zielLagerplatzId)
		{
			var splitPalPos = SplitPalette(palPosStamm, menge);
			if (zielLagerplatzId > 0)
			{
				GetPaletteStamm(splitPalPos.Versandeinheit, splitPalPos.Belegjahr).LagerplatzID = zielLagerplatzId;
				splitPalPos.ParentPalette.LagerplatzID = zielLagerplatzId;
			}

			return splitPalPos;
		}

		/// <summary>
		/// Chooses how a transfer touches the pallet. A full pallet means the quantity equals the
		/// whole position and the pallet is in stock. The checks run in this order: force split
		/// always splits; without WithSplit the transfer is handled as a withdrawal; a partial
		/// quantity on a pallet not marked full-in-process splits; otherwise the pallet itself
		/// moves. Example: position 100, transfer 40, WithSplit on, not forced, not in the full set
		/// gives a split of 40 onto the target place.
		/// </summary>
		PalettePosItem SynchronizeUmbuchung(PalettePosItem palPosStamm, MengePositionItem menge, int? zielLagerplatzId)
		{
			var isFullPalette = palPosStamm.ToMengePosition().EqualsMenge(menge) && palPosStamm.ParentPalette.IstInBestand;

			// Runs before the split decisions so a whole pallet being moved is detached from its
			// parent, or kept on it, before any other step.
			if (isFullPalette && _fullPalettenInProcess.Contains(palPosStamm.ParentPalette.CollectionKey))
				ProcessRemovePaletteFromVaterIfRequired(palPosStamm.ParentPalette, zielLagerplatzId);

			if (BehaviorConfig.ForceSplitFullPalette)
				return SplitPalettePos(palPosStamm, menge, zielLagerplatzId);

			if (!BehaviorConfig.WithSplit)
				return SynchronizeEntnahme(palPosStamm, menge);

			if (!isFullPalette && !_fullPalettenInProcess.Contains(palPosStamm.ParentPalette.CollectionKey))
				return SplitPalettePos(palPosStamm, menge, zielLagerplatzId);

			// Only pallets in the full set are relocated in place; a full pallet outside the set
			// reaches this point with its place unchanged.
			if (zielLagerplatzId > 0 && _fullPalettenInProcess.Contains(palPosStamm.ParentPalette.CollectionKey))
				palPosStamm.ParentPalette.LagerplatzID = zielLagerplatzId;

			var res = palPosStamm.Clone(true);

			// copy first the original quantity from staged entity, then set the movemet quantity

			if (!palPosStamm.ParentPalette.IstInBestand || !isFullPalette)
				res.SetMenge(menge);

			res.ParentPalette.Calculate(true);

			return res;
		}

		/// <summary>
		/// Returns a clone carrying the withdrawn quantity and takes that quantity off the master
		/// position. With WithSplit on a partial quantity, or with force split, the quantity is
		/// first split into its own pallet, so the reduction hits the split pallet and the original
		/// keeps its remainder. Example: position 100, withdraw 30 with split gives a new pallet of
		/// 30 reduced to 0 and the original left at 70.
		/// </summary>
		private PalettePosItem SynchronizeEntnahme(PalettePosItem palPosStamm, MengePositionItem menge)
		{
			var isFullPalette = palPosStamm.ToMengePosition().EqualsMenge(menge) && palPosStamm.ParentPalette.IstInBestand;

			if (isFullPalette && _fullPalettenInProcess.Contains(palPosStamm.ParentPalette.CollectionKey))
				ProcessRemovePaletteFromVaterIfRequired(palPosStamm.ParentPalette, null);

			if ((BehaviorConfig.WithSplit && !isFullPalette && !_fullPalettenInProcess.Contains(palPosStamm.ParentPalette.CollectionKey))
				|| BehaviorConfig.ForceSplitFullPalette)
			{
				palPosStamm = SplitPalette(palPosStamm, menge);
				// SubstractMenge below must act on the stored master of the split pallet, so it is
				// looked up again by the key of the returned position.
				palPosStamm = GetPalettePosStamm(palPosStamm.Versandeinheit, palPosStamm.Belegjahr, palPosStamm.StID);
			}

			var res = palPosStamm.Clone(true);
			res.SetMenge(menge);
			palPosStamm.SubstractMenge(menge, false);
			// Without any split, a partial withdrawal reduces the source pallet in place, so its
			// key is recorded once as a source pallet.
			if (!BehaviorConfig.WithSplit && !isFullPalette && !_fullPalettenInProcess.Contains(palPosStamm.ParentPalette.CollectionKey) && !BehaviorConfig.ForceSplitFullPalette && !QuellPaletten.Contains(palPosStamm.ParentPalette.CollectionKey)) QuellPaletten.Add(palPosStamm.ParentPalette.CollectionKey); 

			res.ParentPalette.Calculate(true);
			return res;
		}

		/// <summary>
		/// Adds the quantity to the master position, initialises the release status using the batch
		/// and serial number caches, marks the pallet in stock on the target place and returns a
		/// clone carrying only the added quantity. The pallet key is recorded once as a target
		/// pallet.
		/// </summary>
		private PalettePosItem SynchronizeZugang(PalettePosItem palPosStamm, MengePositionItem menge, int? zielLagerplatzId)
		{
			var paletteStamm = palPosStamm.ParentPalette;

			// An in-stock pallet can only receive quantity on the place it already sits on; a
			// pallet not in stock may take any target place.
			if (paletteStamm.IstInBestand && paletteStamm.LagerplatzID != zielLagerplatzId)
				throw new InvalidOperationException($"Korrekturumbuchung der VE {palPosStamm.Versandeinheit}:{palPosStamm.Belegjahr} fehlgeschlagen (Ziel-Lagerplatz ungleich VE-Lagerplatz).");

			palPosStamm.AddMenge(menge);

			PaletteDataFunctions.InitFreigabeStatus(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, MitarbeiterNummer, paletteStamm, _chargenCache, _seriennummernCache);

			// The clone is taken before the master's place and stock flag are changed on the next
			// two lines.
			var res = palPosStamm.Clone(true);
			paletteStamm.LagerplatzID = zielLagerplatzId;
			paletteStamm.IstInBestand = true;
			res.SetMenge(menge);
			res.ParentPalette.Calculate(true);
			if (!ZielPaletten.Contains(res.ParentPalette.CollectionKey)) ZielPaletten.Add(res.ParentPalette.CollectionKey);
			return res;
		}

		/// <summary>
		/// Central step used by every Add/Extract path during Prepare. It always works on the
		/// master position found by key, not on the passed instance, validates it, lets
		/// CheckKorrekturUmbuchung queue corrections, then dispatches on Zugang, Umbuchung or
		/// Entnahme. Finally it assigns a movement id to the result's pallet.
		/// </summary>
		PalettePosItem SynchronizePalette(PalettePosItem palettePos, MengePositionItem menge, int? zielLagerplatzId, PalLagerwirkung wirkung)
		{
			PalettePosItem resultPos = null;
			var palPosStamm = GetPalettePosStamm(palettePos.Versandeinheit, palettePos.Belegjahr, palettePos.StID);

			if (palPosStamm == null)
				throw new System.ArgumentNullException("Failed to initialize PalettePosition " + palettePos.CollectionKey);

			ValidateSynchPalette(palPosStamm, wirkung);
			CheckKorrekturUmbuchung(palPosStamm, menge, wirkung);

			if (wirkung == PalLagerwirkung.Zugang)
			{
				resultPos = SynchronizeZugang(palPosStamm, menge, zielLagerplatzId);
			}
			else if (wirkung == PalLagerwirkung.Umbuchung)
			{
				resultPos = SynchronizeUmbuchung(palPosStamm, menge, zielLagerplatzId);
			}
			else if (wirkung == PalLagerwirkung.Entnahme)
			{
				resultPos = SynchronizeEntnahme(palPosStamm, menge);
			}

			UpdateBewegungId(resultPos.ParentPalette);
			return resultPos;
		}

		/// <summary>
		/// Asks the KommBeleg manager to split the quantity from the master position onto another
		/// pallet, then records the source key as a source pallet and the result key as a target
		/// pallet, each once.
		/// </summary>
		public PalettePosItem SplitPalette(PalettePosItem palPosSource, MengePositionItem menge)
		{
			var palPos = GetPalettePosStamm(palPosSource.Versandeinheit, palPosSource.Belegjahr, palPosSource.StID);
			var result = KommBelegManager
				.SplitPalette(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), palPos, menge);

			if (!QuellPaletten.Contains(palPos.ParentPalette.CollectionKey))
				QuellPaletten.Add(palPos.ParentPalette.CollectionKey);

			if (!ZielPaletten.Contains(result.ParentPalette.CollectionKey))
				ZielPaletten.Add(result.ParentPalette.CollectionKey);

			return result;
		}

		/// <summary>
		/// Builds a commissioned pallet from a flat target layout. It opens a KommBeleg with no
		/// destination pallet and the given pallet as the second argument, then matches each target
		/// position to the source position with the same StID and adds it with the target quantity.
		/// Every pair is written to PalettenKommissionierungMapping. Target positions with
		/// sub-positions, or with an StID missing from the source, throw.
		/// </summary>
		public PaletteItem SplitPaletteFlat(PaletteItem palette, PaletteItem zielPalette)
		{
			KommBelegManager.SetDestinationPalette(_man.MainDevice.RealConnection(), 
				_man.MainDevice.RealTransaction(), _man.Id, DateFunctions.ManJahr, (PaletteItem)null, palette);

			foreach (var zielPos in zielPalette.Positionen)
			{
				if (zielPos.SubPositionen.Any())
					throw new NotSupportedException("SplitPaletteFlat: Complex Paletten not supported");

				var sourcePos = palette.Positionen
						.FirstOrDefault(pp => pp.StID == zielPos.StID)
					?? throw new ArgumentException(
						"ZielPalette is not subset of Kommissionierte Palette");
				var resultPos = KommBelegManager.AddPosition(_man.MainDevice.RealConnection(),
					_man.MainDevice.RealTransaction(), zielPos.ToMengePosition(), sourcePos);
				PalettenKommissionierungMapping.Add(new PalettenKommissionierungMapping
				{
					SourceNve = sourcePos.Versandeinheit,
					SourceBelegJahr = sourcePos.Belegjahr,
					SourceStId = sourcePos.StID,
					ZielNve = resultPos.Versandeinheit,
					ZielBelegJahr = resultPos.Belegjahr,
					ZielStId = resultPos.StID
				});
			}

			// The pallet built up by the AddPosition calls is read back from the current
			// KommBeleg.
			var res = KommBelegManager.CurrentKomBeleg.ResultPalette;
			return res;
		}

		/// <summary>
		/// Runs the release-status check first, then a stock check driven by PalettePruefBestand. A
		/// withdrawal from a pallet not in stock throws on Yes and warns on Warn; an addition to a
		/// pallet already in stock throws on YesZugang and warns on WarnZugang. Pallets without
		/// positions pass both stock checks, and any other setting skips them.
		/// </summary>
		private void ValidateSynchPalette(PaletteItem paletteStamm, PalLagerwirkung wirkung)
		{
			var behaviorConfig = BehaviorConfig;

			ValidateFreigabeStatusPalette(paletteStamm, wirkung);

			if (wirkung == PalLagerwirkung.Entnahme && !paletteStamm.IstInBestand && paletteStamm.Positionen.Count > 0)
			{
				if (behaviorConfig.PalettePruefBestand == PalettenBestandCheck.Yes)
					throw new InvalidOperationException($"Versandeinheit {paletteStamm.CollectionKey} ist nicht in Bestand.");

				if (behaviorConfig.PalettePruefBestand == PalettenBestandCheck.Warn)
					Errors.AppendWarning(25020, $"Versandeinheit {paletteStamm.CollectionKey} ist nicht in Bestand.");
			}

			if (wirkung == PalLagerwirkung.Zugang && paletteStamm.IstInBestand && paletteStamm.Positionen.Count > 0)
			{
				if (behaviorConfig.PalettePruefBestand == PalettenBestandCheck.YesZugang)
					throw new InvalidOperationException($"Versandeinheit {paletteStamm.CollectionKey} ist in Bestand.");

				if (behaviorConfig.PalettePruefBestand == PalettenBestandCheck.WarnZugang)
					Errors.AppendWarning(25020, $"Versandeinheit {paletteStamm.CollectionKey} ist in Bestand.");
			}
		}

		private void ValidateSynchPalette(PalettePosItem palposStamm, PalLagerwirkung wirkung)
		{
			ValidateSynchPalette(palposStamm.ParentPalette, wirkung);
		}

		/// <summary>
		/// Maps the release status to a bit of FreigabeStatusZulaessigModus: Geliefert 1, Frei 2,
		/// Angehalten 4, Gesperrt 8. Example: mode 3 allows Frei and Geliefert and rejects
		/// Angehalten and Gesperrt. None is always rejected, a status outside the switch stays
		/// allowed because the flag starts true, and additions skip the check.
		/// </summary>
		private void ValidateFreigabeStatusPalette(PaletteItem paletteStamm, PalLagerwirkung wirkung)
		{
			if (wirkung == PalLagerwirkung.Zugang)
				return;

			var statusZulaessig = true;
			switch (paletteStamm.FreigabeStatus)
			{
				case FreigabeStatus.None:
					statusZulaessig = false;
					break;
				case FreigabeStatus.Frei:
					statusZulaessig = (BehaviorConfig.FreigabeStatusZulaessigModus & 2) == 2;
					break;
				case FreigabeStatus.Geliefert:
					statusZulaessig = (BehaviorConfig.FreigabeStatusZulaessigModus & 1) == 1;
					break;
				case FreigabeStatus.Angehalten:
					statusZulaessig = (BehaviorConfig.FreigabeStatusZulaessigModus & 4) == 4;
					break;
				case FreigabeStatus.Gesperrt:
					statusZulaessig = (BehaviorConfig.FreigabeStatusZulaessigModus & 8) == 8;
					break;
			}

			if (statusZulaessig)
				return;

			// The article number only serves the message and is taken from the first position, or
			// left empty for a pallet without positions.
			var artikelNr = paletteStamm.Positionen.Count > 0 ? paletteStamm.Positionen[0].Artikelnummer : "";
			throw new InvalidOperationException($"Freigabe-Status {paletteStamm.FreigabeStatus} der Versandeinheit {paletteStamm.CollectionKey} (Artikel {artikelNr}) nicht zulässig.");
		}

		/// <summary>
		/// Compares the pallet's current place with the place in the booking quantity. Equal places
		/// need nothing; a withdrawal from another place throws with both short names; an addition
		/// on another place first queues correction transfers of the whole pallet to the booking
		/// place. A transfer with differing places passes through unchanged.
		/// </summary>
		private void CheckKorrekturUmbuchung(PalettePosItem palPosStamm, MengePositionItem menge, PalLagerwirkung wirkung)
		{
			var currentLagerplatz = palPosStamm.ParentPalette.LagerplatzID;
			var correctLagerplatz = menge.LagerPlatzId;

			if (currentLagerplatz == correctLagerplatz)
				return;

			if (wirkung == PalLagerwirkung.Entnahme)
				throw new InvalidOperationException($"Versandeinheit '{palPosStamm.ParentPalette.CollectionKey}': akt. Lagerplatz '{LagerData.LagerplatzToKurzbezeichnung(_man, palPosStamm.ParentPalette.LagerplatzID.GetValueOrDefault())}' entspricht nicht dem Lagerplatz der Lagerbuchung '{LagerData.LagerplatzToKurzbezeichnung(_man, menge.LagerPlatzId)}'");

			if (wirkung == PalLagerwirkung.Zugang)
			{
				// Unplanmäßige Einlagerung Lagerplatztransfer?
				PrepareUmbuchungPalette(palPosStamm.ParentPalette, menge.LagerPlatzId);
			}
		}

		/// <summary>
		/// Moves an in-stock pallet to a new place through correction bookings. Nothing happens
		/// when it is not in stock or already there. Otherwise the pallet is marked full-in-process
		/// so later transfers move it whole, and every flat position of a stock-managed article
		/// gets a booking from the old place to the target. Each booking is synchronized and
		/// queued, then the pallet is registered as a parent and each child is handled the same
		/// way.
		/// </summary>
		public void PrepareUmbuchungPalette(PaletteItem palStamm, int zielLagerplatzId)
		{
			if (!palStamm.IstInBestand)
				return;

			if (zielLagerplatzId == palStamm.LagerplatzID.GetValueOrDefault())
				return;

			// Marking the pallet here makes SynchronizeUmbuchung relocate it as a whole for the
			// bookings created below instead of splitting each position off.
			if (!(_fullPalettenInProcess.Contains(palStamm.CollectionKey)))
				_fullPalettenInProcess.Add(palStamm.CollectionKey);

			// The IU config inherits release mode and warning handling from the current config but
			// always splits. Push and Pop must stay paired. The Pop also runs when the loop
			// throws.
			var behaviorConfig = BehaviorConfigData.GetLager(_man, PalettenCorrekturUmbuchungBewegungsart);
			behaviorConfig.FreigabeStatusZulaessigModus = BehaviorConfig.FreigabeStatusZulaessigModus;
			behaviorConfig.WithSplit = true;
			behaviorConfig.IgnoreWarnungen = BehaviorConfig.IgnoreWarnungen;
			PushBehaviorConfig(behaviorConfig);
			try
			{

			// Captured once before the loop: synchronizing a position can change the pallet's
			// LagerplatzID, and every booking in the loop must still start from the original
			// place.
			int? oldLagerplatz = palStamm.LagerplatzID;
			foreach (var palPos in palStamm.Positionen.ToFlatList())
			{
				var artikel = ArtikelData.Get(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, palPos.Artikelnummer, true);
				// Null when the article has no variant with the position's AuspraegungID; the
				// value is passed on as is.
				var artikelVar = artikel.Varianten.FirstOrDefault(v => v.AuspraegungID == palPos.AuspraegungID);

				// Positions of articles without stock management get neither a booking nor a
				// synchronization.
				if (!artikel.Lagerfuehrung)
					continue;

				var lagerbewegung = palPos.ToMengePosition();
				lagerbewegung.LagerPlatzId = oldLagerplatz.GetValueOrDefault();

				var lagerBuchung = LagerbuchungProvider.CreateLagerbuchung(_man, PalettenCorrekturUmbuchungBewegungsart, artikel, artikelVar, lagerbewegung, zielLagerplatzId);

				// When the provider creates no booking, the position is skipped.
				if (lagerBuchung == null)
					continue;

				lagerBuchung.Referenz = Properties.Resources.InfoPalettenKorrekturUmbuchung;

				// The stock effect comes from the correction config and the target is the
				// booking's resolved target place handle, so the synchronized pallet ends up where
				// the booking puts it.
				AddPalettePos2Lagerbuchung(palPos, palPos.ToMengePosition(), lagerBuchung, behaviorConfig.LagerWirkung, oldLagerplatz, lagerBuchung.ZielLagerplatz.PlatzHandle);

				// Marks the correction booking with -1 under belnetorRVBIgnoreGARRITIX before it is
				// saved; the same mark is set on every correction booking and deleted feedback in
				// this file.
				lagerBuchung.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;

				_korrekturLagerBuchungen.Add(lagerBuchung);
			}

			}
			finally
			{
				PopBehaviorConfig();
			}

			// The parent is registered before the children are recursed, so
			// ProcessRemovePaletteFromVaterIfRequired finds its key while the children are moved
			// and keeps them attached.
			if (palStamm.ChildPaletten.Any())
				AddVaterPaletteInProcess(palStamm);

			// Children already on the target place, or not in stock, return at the first checks of
			// the recursive call.
			foreach (var palChild in palStamm.ChildPaletten)
				PrepareUmbuchungPalette(palChild, zielLagerplatzId);
		}

		/// <summary>
		/// Gives the pallet a new movement id from the TAN generator unless the client-wide logic
		/// setting says otherwise. No id is drawn for a pallet not in stock, for Nein, for
		/// LagerMove when the place is unchanged since loading or shares its Lagerkennung with the
		/// loaded place, for PalMove when the place is unchanged, or for BuchungszeileMerge when an
		/// id already exists. Example: LagerMove from place A to B of the same Lagerkennung keeps
		/// the old id.
		/// </summary>
		private void UpdateBewegungId(PaletteItem pal)
		{
			var updateLogic = (PalettenBewegungsLogic)_man.PropertyManager.PropertiesAllUsers.GetInt16(250203727);

			if (!pal.IstInBestand)
				return;

			if (updateLogic == PalettenBewegungsLogic.Nein)
				return;

			if ((updateLogic == PalettenBewegungsLogic.LagerMove) && (pal.LagerPlatzIdLoaded == pal.LagerplatzID))
				return;

			if ((updateLogic == PalettenBewegungsLogic.LagerMove) && 
				(LagerData.LagerplatzToLagerkennung(_man, pal.LagerplatzID.GetValueOrDefault()) == LagerData.LagerplatzToLagerkennung(_man, pal.LagerPlatzIdLoaded.GetValueOrDefault())))
				return;

			if ((updateLogic == PalettenBewegungsLogic.PalMove) && (pal.LagerPlatzIdLoaded == pal.LagerplatzID))
				return;

			if (updateLogic == PalettenBewegungsLogic.BuchungszeileMerge &&  pal.BewegungsId.HasValue)
				return;

			// The id is written to the passed pallet, which may be a clone, and copied to the
			// stored master so both carry the same value.
			pal.BewegungsId = _man.MainDevice.GetAbaTan(_man.Id, "abaGetPalettenTan", "abaPaletteBewegung", 1);

			var paletteStamm = GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr);
			paletteStamm.BewegungsId = pal.BewegungsId;
		}



		#endregion VaterLogic


		#region Public Methods

		/// <summary>
		/// Creates an empty pallet dated today. A zero belegjahr is derived from the period of
		/// today by integer division by 1000, so a period value of 123004 gives 123.
		/// </summary>
		public PaletteItem GetNewPalette(
			long versandeinheit = 0, 
			short belegjahr = 0, 
			string machineNummer = null, 
			int externalILN = 0)
		{
			DateTime buchungsDatum = DateTime.Now.Date;
			if (belegjahr == 0)
				belegjahr = ConversionHelper.ToInt16(_man.PeriodenManager.Perioden.Date2Periode(buchungsDatum).Value / 1000);

			return GetNewPalette(_man.MainDevice.RealConnection(), 
				_man.MainDevice.RealTransaction(), 
				_man.Id, 
				buchungsDatum, 
				versandeinheit, 
				belegjahr, 
				machineNummer, 
				externalILN,
				(PaletteItem)null);
		}

		/// <summary>
		/// Same period rule as GetNewPalette, but the full current timestamp rather than only the
		/// date goes to the base method this one hides.
		/// </summary>
		public new PaletteItem CreatePalette(
			ArtikelItem artikel,
			int auspraegungId,
			MengePositionItem menge,
			long versandeinheit = 0,
			short belegjahr = 0,
			string machineNummer = null,
			int externalILN = 0,
			string ladungstraeger = null)
		{
			DateTime buchungsDatumTime = DateTime.Now;
			if (belegjahr == 0)
				belegjahr = ConversionHelper.ToInt16(_man.PeriodenManager.Perioden.Date2Periode(buchungsDatumTime.Date).Value / 1000);
			return CreatePalette(
								_man.MainDevice.RealConnection(), 
								_man.MainDevice.RealTransaction(), 
								_man.Id, 
								buchungsDatumTime, 
								artikel, 
								auspraegungId, 
								menge, 
								versandeinheit, 
								belegjahr, 
								machineNummer, 
								externalILN, 
								ladungstraeger);
		}

		/// <summary>
		/// Registers a pallet built from a template whose key must not exist yet. The clone gets
		/// this client's id and starts out of stock, a CreatePalette tracking event is enqueued,
		/// and a further clone is added to the master store. The caller receives a third clone
		/// rather than the stored instance.
		/// </summary>
		public PaletteItem CreatePalette(PaletteItem paletteTemplate)
		{
			var res = GetPalette(paletteTemplate.Versandeinheit, paletteTemplate.Belegjahr);
			if (res != null)
				throw new ArgumentException("Palette " + res.CollectionKey + " bereits Vorhanden");
			res = paletteTemplate.Clone(true);
			res.Mandant = _man.Id;
			res.IstInBestand = false;

			var trackingEvent = new TrackingEvent(
											_man.Id, 
											DateTime.Now.Date, 
											MitarbeiterNummer, 
											_verursacherTyp, 
											_verursacherTypDetaliert, 
											_verursacherId, 
											_verursacherMaschineId)
			{
				Palette = res,
				EventTyp = TrackingEventType.CreatePalette
			};

			TrackingQueue.Enqueue(trackingEvent);
			PalettenDataProvider._palettenStamm.Add(res.Clone(true));

			return res.Clone(true);
		}

		/// <summary>
		/// These lookups supply the client's connection, transaction and id to the matching base
		/// methods.
		/// </summary>
		public PaletteItem GetPaletteStamm(long versandeinheit, short belegJahr)
		{
			return GetPaletteStamm(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, versandeinheit, belegJahr);
		}

		public PaletteItem GetPalette(long versandeinheit, short belegJahr)
		{
			return GetPalette(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, versandeinheit, belegJahr);
		}

		public PaletteItem GetPalette(long versandeinheit)
		{
			return GetPalette(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, versandeinheit);
		}

		/// <summary>
		/// Searches the flattened positions, sub-positions included, of the master pallet; returns
		/// null when the pallet is unknown or no position has the StID.
		/// </summary>
		public PalettePosItem GetPalettePosStamm(long versandeinheit, short belegJahr, int stId)
		{
			var paletteStamm = GetPaletteStamm(_man.MainDevice.RealConnection(),
				_man.MainDevice.RealTransaction(),
				_man.Id, versandeinheit, belegJahr);
			return paletteStamm?.Positionen
				.ToFlatList()
				.FirstOrDefault(b => b.StID == stId);
		}


		/// <summary>
		/// Ruft Mutterpalette-Information auch vom Server ab.
		/// </summary>
		public PalettePosItem GetPalettePos(long versandeinheit, short belegJahr, int stId)
		{
			var pal = GetPalette(_man.MainDevice.RealConnection(),
				_man.MainDevice.RealTransaction(),
				_man.Id, versandeinheit, belegJahr);
			return pal?.Positionen
				.ToFlatList()
				.FirstOrDefault(b => b.StID == stId);
		}

		/// <summary>
		/// Synchronizes the position for a stock booking, enqueues a tracking event with the
		/// booking and both places, and links the resulting pallet to the booking. The other Add
		/// paths below follow the same three steps and differ only in the source object and the
		/// store that receives the link.
		/// </summary>
		PalettePosItem AddPalettePos2Lagerbuchung(PalettePosItem palPos, MengePositionItem menge, LagerplatzBuchung lagerbuchung, PalLagerwirkung wirkung, int? quellLagerplatzId, int? zielLagerplatzId)
		{
			var res = SynchronizePalette(palPos, menge, zielLagerplatzId, wirkung);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				Lagerbuchung = lagerbuchung,
				QuellLagerPlatzId = quellLagerplatzId,
				ZielLagerPlatzId = zielLagerplatzId,
				Palette = res?.ParentPalette.Clone(true),
				LagerWirkung = wirkung
			};

			TrackingQueue.Enqueue(trackingEvent);
			PalettenDataLager.AddPalette(_man, res?.ParentPalette, lagerbuchung);

			return res;
		}

		/// <summary>
		/// Same as AddPalettePos2Lagerbuchung, but the tracking event and the link refer to a
		/// production feedback.
		/// </summary>
		PalettePosItem AddPalettePos2PpsRm(PalettePosItem palPos, MengePositionItem menge, Rueckmeldung rm, PalLagerwirkung wirkung, int? quellLagerplatzId, int? zielLagerplatzId)
		{
			var res = SynchronizePalette(palPos, menge, zielLagerplatzId, wirkung);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				Rueckmeldung = rm,
				QuellLagerPlatzId = quellLagerplatzId,
				ZielLagerPlatzId = zielLagerplatzId,
				Palette = res?.ParentPalette.Clone(true),
				LagerWirkung = wirkung
			};

			TrackingQueue.Enqueue(trackingEvent);
			PalettenDataPps.AddPalette(_man, res?.ParentPalette, rm);

			return res;
		}

		/// <summary>
		/// Reverses a production feedback: the tracking event is flagged as reversed with the
		/// quantity's place as both source and target, and the link of the pallet originally passed
		/// in, not of the synchronized result, is removed from the feedback.
		/// </summary>
		private PalettePosItem ExtractPalettePosFromPpsRueckmeldung(PalettePosItem palPos, MengePositionItem menge, Rueckmeldung rm, PalLagerwirkung wirkung, int? quellLagerplatzId, int? zielLagerplatzId)
		{
			var res = SynchronizePalette(palPos, menge, zielLagerplatzId, wirkung);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				Rueckmeldung = rm,
				QuellLagerPlatzId = menge.LagerPlatzId,
				ZielLagerPlatzId = menge.LagerPlatzId,
				Palette = res?.ParentPalette.Clone(true),
				LagerWirkung = wirkung,
				IstReverced = true
			};

			TrackingQueue.Enqueue(trackingEvent);
			PalettenDataPps.RemovePalette(_man, palPos.ParentPalette, rm);

			return res;
		}

		/// <summary>
		/// Reverses a stock booking in the same way as ExtractPalettePosFromPpsRueckmeldung,
		/// removing the pallet link from the booking.
		/// </summary>
		private PalettePosItem ExtractPalettePosFromLagerbuchung(PalettePosItem palPos, MengePositionItem menge, LagerplatzBuchung buchung, PalLagerwirkung wirkung, int? quellLagerplatzId, int? zielLagerplatzId)
		{
			var res = SynchronizePalette(palPos, menge, zielLagerplatzId, wirkung);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				Lagerbuchung = buchung,
				QuellLagerPlatzId = menge.LagerPlatzId,
				ZielLagerPlatzId = menge.LagerPlatzId,
				Palette = res?.ParentPalette.Clone(true),
				LagerWirkung = wirkung,
				IstReverced = true
			};

			TrackingQueue.Enqueue(trackingEvent);
			PalettenDataLager.RemovePalette(_man, palPos.ParentPalette, buchung);

			return res;
		}

		/// <summary>
		/// Finds the pallet among those linked to the document position and the position by StID,
		/// throwing when either is absent. It synchronizes the position's full quantity at the
		/// pallet's own place, enqueues a reversed tracking event and removes the pallet from the
		/// document position.
		/// </summary>
		private PalettePosItem ExtractPalettePosFromBelegPosition(long versandeinheit, short belegjahr, int stId, PalLagerwirkung wirkung, BelegPosition belPos)
		{
			var pal = PalettenDataAbf.GetPaletten(_man, belPos)
				.FirstOrDefault(p => p.Versandeinheit == versandeinheit && p.Belegjahr == belegjahr);

			var palPos = pal?.Positionen
				.FirstOrDefault(pp => pp.StID == stId);

			if (palPos == null)
			{
				throw new ArgumentOutOfRangeException($"Belegposition does not contain PalettePos {versandeinheit}:{belegjahr}:{stId}");
			}

			var res = SynchronizePalette(palPos, palPos.ToMengePosition(), palPos.ParentPalette.LagerplatzID, wirkung);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				BelegPos = belPos,
				QuellLagerPlatzId = palPos.ParentPalette.LagerplatzID,
				ZielLagerPlatzId = res.ParentPalette.LagerplatzID,
				Palette = res?.ParentPalette.Clone(true),
				LagerWirkung = wirkung,
				IstReverced = true
			};

			TrackingQueue.Enqueue(trackingEvent);
			PalettenDataAbf.RemovePalette(_man, pal.Versandeinheit, pal.Belegjahr, belPos);

			return res;
		}


		/// <summary>
		/// Nur eindimensionale Kindpaletten ohne PalPos werden unterstützt.
		/// </summary>
		public PaletteBewegung AddVaterPaletteReferenz2Beleg(PaletteItem palette, Beleg beleg)
		{
			// Registers a whole-pallet movement for a document, with no position reference. The
			// stock effect comes from the Abf config of the document type, and the current place
			// serves as both source and target.
			var paleStamm = GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr) ?? throw new ArgumentNullException("Failed to initialize Palette " + palette.CollectionKey);

			var wirkung = BehaviorConfigData.GetAbf(_man, beleg.Belegart).LagerWirkung;
			// Validation uses the passed pallet, not the master loaded above.
			ValidateSynchPalette(palette, wirkung);

			var res = new PaletteBewegung()
			{
				LagerWirkung = wirkung,
				PaletteReference = paleStamm.Clone(false),
				Beleg = beleg,
				QuellLagerplatz = paleStamm.LagerplatzID,
				ZielLagerplatz = paleStamm.LagerplatzID
			};
			PalettenBewegungen.Add(res);
			return res;
		}

		/// <summary>
		/// Attaches a pallet without positions to a document: a shallow clone is tracked and merged
		/// into the document's pallet list. Pallets with positions throw.
		/// </summary>
		private PaletteItem AddVaterPalette2Beleg(PaletteItem palette, Beleg beleg, PalLagerwirkung wirkung)
		{
			if (palette.Positionen.Count > 0)
				throw new NotImplementedException("Not implemented for palette with positions");

			var res = palette.Clone(false);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				Beleg = beleg,
				QuellLagerPlatzId = res?.LagerplatzID,
				ZielLagerPlatzId = res?.LagerplatzID,
				Palette = res,
				LagerWirkung = wirkung
			};

			TrackingQueue.Enqueue(trackingEvent);
			PalettenDataAbf.GetPaletten(_man, beleg).Merge(res, true);

			return res;
		}

		/// <summary>
		/// Synchronizes for a document position. The tracking event and the Abf store each receive
		/// a pallet built from their own clone of the result position.
		/// </summary>
		private PalettePosItem AddPalettePos2BelegPosition(PalettePosItem palPos, MengePositionItem menge, BelegPosition belPos, PalLagerwirkung wirkung, int? quellLagerplatzId, int? zielLagerplatzId)
		{
			var res = SynchronizePalette(palPos, menge, zielLagerplatzId, wirkung);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				BelegPos = belPos,
				QuellLagerPlatzId = quellLagerplatzId,
				ZielLagerPlatzId = zielLagerplatzId,
				Palette = res?.Clone((PaletteItem)null, true).ParentPalette,
				LagerWirkung = wirkung
			};

			TrackingQueue.Enqueue(trackingEvent);
			PalettenDataAbf.AddPalette(_man, res?.Clone((PaletteItem)null, true).ParentPalette, belPos);

			return res;
		}

		/// <summary>
		/// The stock effect reaches the document through the parts-list line; the tracking event
		/// carries both that line and its parent position.
		/// </summary>
		private PalettePosItem AddPalettePos2BelegStueckliste(PalettePosItem palPos, MengePositionItem menge, BelegStueckliste stck, PalLagerwirkung wirkung, int? quellLagerplatzId, int? zielLagerplatzId)
		{
			var res = SynchronizePalette(palPos, menge, zielLagerplatzId, wirkung);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				BelegPos = stck.Parent,
				BelegPosStck = stck,
				QuellLagerPlatzId = quellLagerplatzId,
				ZielLagerPlatzId = zielLagerplatzId,
				Palette = res?.ParentPalette.Clone(true),
				LagerWirkung = wirkung
			};

			TrackingQueue.Enqueue(trackingEvent);
			PalettenDataAbf.AddPalette(_man, res?.ParentPalette, stck);

			return res;
		}

		/// <summary>
		/// Only registers the movement; it takes effect in Prepare. Validating now reports status
		/// and stock problems at registration time. The stock effect comes from the Lager config of
		/// the booking's Bewegungsart.
		/// </summary>
		public PaletteBewegung AddPalPosReference2Lagerbuchung(PalPosReferenceItem palPosRef, LagerplatzBuchung buchung, int? quellLagerplatzId, int? zeilLagerplatzId, bool removeFromVater)
		{
			var palPos = GetPalettePosStamm(palPosRef.Versandeinheit, palPosRef.Belegjahr, palPosRef.StID)
				?? throw new System.ArgumentNullException("Failed to initialize PalettePosition "+ palPosRef.CollectionKey);

			var wirkung = BehaviorConfigData.GetLager(_man, buchung.Bewegungsart).LagerWirkung;
			ValidateSynchPalette(palPos, wirkung);

			var res = new PaletteBewegung()
			{
				LagerWirkung = wirkung,
				PalPosRef = palPosRef,
				Lagerbuchung = buchung,
				QuellLagerplatz = quellLagerplatzId,
				ZielLagerplatz = zeilLagerplatzId
			};
			PalettenBewegungen.Add(res);
			return res;

		}

		/// <summary>
		/// Registers a production feedback movement; the effect is derived from the feedback type.
		/// </summary>
		public PaletteBewegung AddPalPosReference2PpsRm(PalPosReferenceItem palPosRef, Rueckmeldung rm, int? quellLagerplatzId, int? zeilLagerplatzId, bool removeFromVater)
		{
			var palPos = GetPalettePosStamm(palPosRef.Versandeinheit, palPosRef.Belegjahr, palPosRef.StID)
				  ?? throw new System.ArgumentNullException("Failed to initialize PalettePosition " + palPosRef.CollectionKey);

			var wirkung = BehaviorConfigData.GetLagerWirkungPpsRm(rm.RueckmeldungTyp);
			ValidateSynchPalette(palPos, wirkung);

			var res = new PaletteBewegung()
			{
				LagerWirkung = wirkung,
				PalPosRef = palPosRef,
				Rueckmeldung = rm,
				QuellLagerplatz = quellLagerplatzId,
				ZielLagerplatz = zeilLagerplatzId
			};
			PalettenBewegungen.Add(res);
			return res;

		}

		/// <summary>
		/// Registers the reversal of a production feedback: the feedback type's effect is inverted
		/// and IsExtract makes Prepare take the extract path.
		/// </summary>
		public PaletteBewegung ExtractPosReferenceFromPpsRm(PalPosReferenceItem palPosRef, Rueckmeldung rm, int? quellLagerplatzId, int? zeilLagerplatzId)
		{
			var palPos = GetPalettePosStamm(palPosRef.Versandeinheit, palPosRef.Belegjahr, palPosRef.StID)
				   ?? throw new System.ArgumentNullException("Failed to initialize PalettePosition " + palPosRef.CollectionKey);

			var wirkung = BehaviorConfigData.ReverseLagerWirkung(BehaviorConfigData.GetLagerWirkungPpsRm(rm.RueckmeldungTyp));
			ValidateSynchPalette(palPos, wirkung);

			var res = new PaletteBewegung()
			{
				LagerWirkung = wirkung,
				PalPosRef = palPosRef,
				Rueckmeldung = rm,
				QuellLagerplatz = quellLagerplatzId,
				ZielLagerplatz = zeilLagerplatzId,
				IsExtract = true
			};

			PalettenBewegungen.Add(res);
			return res;
		}

		/// <summary>
		/// Registers the reversal of a document position with the inverted Abf effect of its
		/// document type; IsExtract makes Prepare call ExtractPalettePosFromBelegPosition.
		/// </summary>
		public PaletteBewegung ExtractPosReferenceFromBelegPosition(PalPosReferenceItem palPosRef, BelegPosition belPos, int? quellLagerplatzId, int? zeilLagerplatzId)
		{
			var palPos = GetPalettePosStamm(palPosRef.Versandeinheit, palPosRef.Belegjahr, palPosRef.StID)
				   ?? throw new System.ArgumentNullException("Failed to initialize PalettePosition " + palPosRef.CollectionKey);

			var wirkung = BehaviorConfigData.ReverseLagerWirkung(BehaviorConfigData.GetAbf(_man, belPos.Parent.Belegart).LagerWirkung);
			ValidateSynchPalette(palPos, wirkung);

			var res = new PaletteBewegung()
			{
				LagerWirkung = wirkung,
				PalPosRef = palPosRef,
				BelegPosition = belPos,
				QuellLagerplatz = quellLagerplatzId,
				ZielLagerplatz = zeilLagerplatzId,
				IsExtract = true
			};

			PalettenBewegungen.Add(res);
			return res;
		}

		/// <summary>
		/// Registers the reversal of a stock booking with the inverted Lager effect of its
		/// Bewegungsart and IsExtract set.
		/// </summary>
		public PaletteBewegung ExtractPosReferenceFromLagerbuchung(PalPosReferenceItem palPosRef, LagerplatzBuchung buchung, int? quellLagerplatzId, int? zeilLagerplatzId)
		{
			var palPos = GetPalettePosStamm(palPosRef.Versandeinheit, palPosRef.Belegjahr, palPosRef.StID)
				   ?? throw new System.ArgumentNullException("Failed to initialize PalettePosition " + palPosRef.CollectionKey);

			var wirkung = BehaviorConfigData.ReverseLagerWirkung(BehaviorConfigData.GetLager(_man, buchung.Bewegungsart).LagerWirkung);
			ValidateSynchPalette(palPos, wirkung);

			var res = new PaletteBewegung()
			{
				LagerWirkung = wirkung,
				PalPosRef = palPosRef,
				Lagerbuchung = buchung,
				QuellLagerplatz = quellLagerplatzId,
				ZielLagerplatz = zeilLagerplatzId,
				IsExtract = true
			};

			PalettenBewegungen.Add(res);
			return res;
		}

		/// <summary>
		/// Registers a document position movement with the Abf effect of the position's document
		/// type.
		/// </summary>
		public PaletteBewegung AddPalPosReference2AbfBelegPosition(PalPosReferenceItem palPosRef, BelegPosition belPos, int? quellLagerplatzId, int? zeilLagerplatzId, bool removeFromVater)
		{
			var palPos = GetPalettePosStamm(palPosRef.Versandeinheit, palPosRef.Belegjahr, palPosRef.StID)
				  ?? throw new System.ArgumentNullException("Failed to initialize PalettePosition " + palPosRef.CollectionKey);

			var wirkung = BehaviorConfigData.GetAbf(_man, belPos.Parent.Belegart).LagerWirkung;
			ValidateSynchPalette(palPos, wirkung);

			var res = new PaletteBewegung()
			{
				LagerWirkung = wirkung,
				PalPosRef = palPosRef,
				BelegPosition = belPos,
				QuellLagerplatz = quellLagerplatzId,
				ZielLagerplatz = zeilLagerplatzId
			};
			PalettenBewegungen.Add(res);
			return res;
		}

		/// <summary>
		/// Registers a parts-list line movement; the document type is reached through the line's
		/// position and that position's document.
		/// </summary>
		public PaletteBewegung AddPalPosReference2AbfBelegPositionStueckliste(PalPosReferenceItem palPosRef, BelegStueckliste belPosStuck, int? quellLagerplatzId, int? zeilLagerplatzId, bool removeFromVater)
		{
			var palPos = GetPalettePosStamm(palPosRef.Versandeinheit, palPosRef.Belegjahr, palPosRef.StID) 
				?? throw new System.ArgumentNullException("Failed to initialize PalettePosition " + palPosRef.CollectionKey);

			var wirkung = BehaviorConfigData.GetAbf(_man, belPosStuck.Parent.Parent.Belegart).LagerWirkung;
			ValidateSynchPalette(palPos, wirkung);

			var res = new PaletteBewegung()
			{
				LagerWirkung = wirkung,
				PalPosRef = palPosRef,
				BelegPosition = belPosStuck.Parent,
				BelegStueckliste = belPosStuck,
				QuellLagerplatz = quellLagerplatzId,
				ZielLagerplatz = zeilLagerplatzId
			};
			PalettenBewegungen.Add(res);
			return res;
		}


		/// <summary>
		/// Records a manual quantity change as a withdrawal of the old state followed by an
		/// addition of the new one. Example: 100 changed to 80 enqueues an Entnahme snapshot of 100
		/// and a Zugang snapshot of 80; a change to 0 enqueues only the withdrawal.
		/// </summary>
		public void ChangeManuellPalettePosStamm(PalettePosItem palPos)
		{
			var palPosStamm = GetPalettePosStamm(palPos.Versandeinheit, palPos.Belegjahr, palPos.StID);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				QuellLagerPlatzId = palPos.ParentPalette.LagerplatzID,
				ZielLagerPlatzId = palPos.ParentPalette.LagerplatzID,
				Palette = palPosStamm?.Clone((PaletteItem)null, true).ParentPalette,
				LagerWirkung = PalLagerwirkung.Entnahme
			};
			// The withdrawal event is enqueued before the place comparison, so a rejected place
			// change leaves it in the queue.
			TrackingQueue.Enqueue(trackingEvent);

			if (palPos.ParentPalette.LagerplatzID != palPosStamm.ParentPalette.LagerplatzID)
			{
				throw new InvalidOperationException("Das Ändern des Lagerplatzes wird aktuell nicht unterstützt.");
			}

			palPosStamm.SetMenge(palPos.ToMengePosition());
			if (palPos.MengeBasis == 0)
				return;

			trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				QuellLagerPlatzId = palPos.ParentPalette.LagerplatzID,
				ZielLagerPlatzId = palPos.ParentPalette.LagerplatzID,
				Palette = palPosStamm?.Clone((PaletteItem)null, true).ParentPalette,
				LagerWirkung = PalLagerwirkung.Zugang
			};
			TrackingQueue.Enqueue(trackingEvent);
		}

		/// <summary>
		/// Changes a position's quantity. Without a new booking, or for a pallet not in stock, the
		/// new quantity is set directly and tracked. Otherwise two bookings are created on the
		/// pallet's place, one for the current full quantity and one for the new quantity, both
		/// queued as corrections and registered as movements, so Prepare and
		/// ExecuteKorrekturLagerbuchungen must still run.
		/// </summary>
		public void ChangeMenge(PalettePosItem palettePos, MengePositionItem mengeItem, bool createNewBuchung, bool useOwnTrans)
		{
			if (palettePos == null)
				throw new OfficeLineException(25020, "Versandeinheit nicht angegeben.");

			// The flag means an own transaction is open and not yet committed; with useOwnTrans
			// false nothing is begun, committed or rolled back here.
			var tracking = useOwnTrans;
			try
			{
				if (tracking)
					_man.MainDevice.GenericConnection.BeginTransaction();

				if (!createNewBuchung || !palettePos.ParentPalette.IstInBestand)
				{
					palettePos.SetMenge(mengeItem);
					ChangeManuellPalettePosStamm(palettePos);
				}
				else
				{
					CreateLagerbuchung("EM", palettePos, palettePos.ToPalPosReference(), palettePos.ToMengePosition(), palettePos.ParentPalette.LagerplatzID.GetValueOrDefault());

					var palPosZugang = new PalPosReferenceItem
					{
						Versandeinheit = palettePos.Versandeinheit,
						Belegjahr = palettePos.Belegjahr,
						StID = palettePos.StID
					};
					palPosZugang.SetMenge(mengeItem);
					CreateLagerbuchung("ZM", palettePos, palPosZugang, mengeItem, palettePos.ParentPalette.LagerplatzID.GetValueOrDefault());
				}

				if (tracking)
					_man.MainDevice.GenericConnection.CommitTransaction();

				// Cleared only after the commit, so any exception leaves it set and the finally
				// block rolls back.
				tracking = false;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
			finally
			{
				if (tracking)
					_man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}

		/// <summary>
		/// Deletes a pallet in several steps: it optionally reverses the production feedbacks,
		/// replays the pending movements through Prepare, marks the master deleted and resets its
		/// scan flags, then writes through Execute. Each step that leaves Errors filled returns at
		/// once; with an own transaction the flag is then still set and the finally block rolls
		/// back.
		/// </summary>
		public void Delete(
			PaletteItem palette, 
			bool setkennzeichendeleted,
			bool ownTrans,
			bool deleteBuchung)
		{
			if (palette == null)
				throw new ArgumentNullException("Versandeinheit");

			var tracking = ownTrans;
			try
			{
				if (tracking)
					_man.MainDevice.GenericConnection.BeginTransaction();

				if (deleteBuchung)
					DeleteRueckmeldung(palette);

				if (Errors.Any()) return;

				// Prepare also replays the extract movements DeleteRueckmeldung has just
				// registered.
				Prepare();

				if (Errors.Any()) return;

				var paletteStamm = GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr);

				if (setkennzeichendeleted)
				{
					// The flags are set on the master after Prepare, so they are not overwritten
					// by the replayed movements and Execute writes them.
					paletteStamm.IstGeloescht = true;
					paletteStamm.Aktiv = false;
					paletteStamm.IstInBestand = false;
				}
				if (deleteBuchung)
				{
					paletteStamm.IstVerarbeitet2Fertigmeldung = false;
					paletteStamm.IstScanVerarbeitet = false;
					paletteStamm.GescanntDatum = null;
				}

				Execute();

				if (Errors.Any()) return;

				if (tracking)
					_man.MainDevice.GenericConnection.CommitTransaction();
				tracking = false;
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				if (tracking)
					_man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}

		/// <summary>
		/// Reverses the production feedbacks behind a pallet with a production order that is in
		/// stock. For each feedback found by the pallet's batch ids, it registers an extract
		/// movement for every linked pallet position, marks and deletes the link rows, then deletes
		/// the feedback itself. Exceptions are stored in Errors instead of being thrown, which
		/// Delete checks afterwards.
		/// </summary>
		public void DeleteRueckmeldung(PaletteItem palette)
		{
			if (palette.ProdAuftragNr.GetValueOrDefault() == 0)
				return;

			if (!palette.IstInBestand)
				return;

			try
			{
				var batchIds = PalettenDataPps.GetBatchIds(_man, palette.ProdAuftragNr.GetValueOrDefault(), palette.Versandeinheit, palette.Belegjahr);

				if (!batchIds.Any())
					return;

				var rueckmeldungen = belnetor.Sage100.Integration.Pps.RueckmeldungProvider.GetRueckmeldungenByBatchId(_man, batchIds.ToArray());
				foreach (var rm in rueckmeldungen)
				{
					var pal = PalettenDataPps.GetPaletten(_man, rm);
					// These movements are only registered; they run on the next Prepare.
					foreach (var palPos in pal.SelectMany(p => p.Positionen))
						ExtractPosReferenceFromPpsRm(palPos.ToPalPosReference(), rm, rm.LagerplatzHandle, rm.LagerplatzHandle);

					rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;

					PalettenDataPps.Delete(_man, rm.RueckmeldungsHandle);
					if (!rm.Delete(true, false))	// referenzen müssen erst aufgehoben werden, dazu auch PalettenManager.Execute rufen.
						throw new OfficeLineException(rm.Errors.GetDescriptionSummary());
				}
			}
			catch (Exception ex)
			{
				Errors.AddException(ex, false);
			}
		}

		/// <summary>
		/// Blank keys are ignored, and a key already present stays once.
		/// </summary>
		public void AddVaterPaletteInProcess(string paletteKey)
		{
			if (string.IsNullOrWhiteSpace(paletteKey))
				return;

			if (!_vaterPalettenInProcess.Contains(paletteKey))
				_vaterPalettenInProcess.Add(paletteKey);
		}

		public void AddVaterPaletteInProcess(PaletteItem palette)
		{
			if (palette == null)
				return;
			AddVaterPaletteInProcess(palette.CollectionKey);
		}

		/// <summary>
		/// Decides whether a pallet being moved leaves its parent. Without a parent nothing
		/// happens. When the parent is moving too, the parent is handled first against the same
		/// target, and the child stays attached unless the target is a production store. Otherwise
		/// the child is detached. Example: child C of registered parent P moved to an ordinary
		/// place stays on P; moved to a production place it is detached.
		/// </summary>
		void ProcessRemovePaletteFromVaterIfRequired(PaletteItem pal, int? zielLagerplatzId)
		{
			if (!pal.VaterVersandeinheit.HasValue)
				return;

			var vaterPaletteKey = PaletteItem.GetCollectionKey(pal.VaterVersandeinheit.GetValueOrDefault(), pal.VaterBelegjahr.GetValueOrDefault());

			if (_vaterPalettenInProcess.Contains(vaterPaletteKey))
			{
				ProcessRemovePaletteFromVaterIfRequired(GetPaletteStamm(pal.VaterVersandeinheit.Value, pal.VaterBelegjahr.Value), zielLagerplatzId);
				if (!LagerData.IstProduktionslager(_man, zielLagerplatzId.GetValueOrDefault()))
					return;
			}

			RemovePaletteFromVater(pal);
		}

		/// <summary>
		/// Detaches a pallet from its parent using the master data; no parent, or the pallet named
		/// as its own parent, means nothing to do. An AfterMovePalette event for the child names
		/// the old parent. The parent's snapshot is taken before the link is removed on both sides,
		/// and its event is enqueued after. If the parent's master cannot be loaded, only the
		/// child's event is enqueued and the link is left as it is.
		/// </summary>
		public void RemovePaletteFromVater(PaletteItem pal)
		{
			var paleStamm = GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr);
			if (paleStamm.VaterVersandeinheit.GetValueOrDefault() == 0)
				return;

			if (paleStamm.VaterVersandeinheit.GetValueOrDefault() == paleStamm.Versandeinheit
			&& paleStamm.VaterBelegjahr.GetValueOrDefault() == paleStamm.Belegjahr)
				return;

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				EventTyp = TrackingEventType.AfterMovePalette,
				Palette = paleStamm.Clone(false),
				LagerWirkung = PalLagerwirkung.None,
				EventTypDetaliert  = $"Vater: {paleStamm.VaterVersandeinheit}:{paleStamm.VaterBelegjahr}"
			};
			TrackingQueue.Enqueue(trackingEvent);

			var vaterPalStamm = GetPaletteStamm(pal.VaterVersandeinheit.GetValueOrDefault(), pal.VaterBelegjahr.GetValueOrDefault())
				;
			if (vaterPalStamm == null) return;

			var trackingEvent2 = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				EventTyp = TrackingEventType.AfterMovePalette,
				Palette = vaterPalStamm.Clone(false),
				LagerWirkung = PalLagerwirkung.None,
				EventTypDetaliert = $"Kind: {pal.Versandeinheit}:{pal.Belegjahr}"
			};
			paleStamm.RemoveFromVater();
			vaterPalStamm.ChildPaletten.Remove(paleStamm.CollectionKey);

			TrackingQueue.Enqueue(trackingEvent2);
		}

		/// <summary>
		/// Walks the children backwards because each RemovePaletteFromVater call removes the child
		/// from this same list.
		/// </summary>
		public void RemoveChildPaletten(PaletteItem pal)
		{
			var palStamm = GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr);
			for (int i = palStamm.ChildPaletten.Count - 1; i >= 0; i--)
			{
				RemovePaletteFromVater(palStamm.ChildPaletten[i]);
			}
		}

		/// <summary>
		/// Puts a pallet onto a parent. It first detaches the pallet from any former parent, points
		/// the passed pallet at the new one and moves the child's master to the parent's place
		/// through correction bookings. The two are then linked, the parent is registered as in
		/// process and recalculated, and MovePalette events are enqueued for child and parent.
		/// </summary>
		public void AddPalette2Palette(PaletteItem vaterPalette, PaletteItem palette)
		{
			if (palette.Versandeinheit == vaterPalette.Versandeinheit && palette.Belegjahr == vaterPalette.Belegjahr)
				return;

			RemovePaletteFromVater(palette);
			palette.VaterVersandeinheit = vaterPalette.Versandeinheit;
			palette.VaterBelegjahr = vaterPalette.Belegjahr;

			var palChild = GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr);
			var palFather = GetPaletteStamm(vaterPalette.Versandeinheit, vaterPalette.Belegjahr);

			// A parent without a place takes the child's place, so PrepareUmbuchungPalette then
			// finds both on one place and books nothing. Example: parent place 0, child on 12
			// gives a parent on 12 and no correction.
			if (palFather.LagerplatzID.GetValueOrDefault() == 0)
				palFather.LagerplatzID = palChild.LagerplatzID;
			PrepareUmbuchungPalette(palChild, palFather.LagerplatzID.GetValueOrDefault());

			palChild.SetVaterPalette(palFather);
			AddVaterPaletteInProcess(palFather);
			palFather.Calculate(false);

			var trackingEvent = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				EventTyp = TrackingEventType.MovePalette,
				Palette = palChild.Clone(false),
				LagerWirkung = PalLagerwirkung.None,
				EventTypDetaliert = $"Vater: {palFather.Versandeinheit}:{palFather.Belegjahr}"
			};
			TrackingQueue.Enqueue(trackingEvent);

			var trackingEvent2 = new TrackingEventContainer(_man, MitarbeiterNummer, VerursacherTyp, VerursacherTypDetaliert, VerursacherId, VerursacherMaschineId)
			{
				EventTyp = TrackingEventType.MovePalette,
				Palette = palFather.Clone(false),
				LagerWirkung = PalLagerwirkung.None,
				EventTypDetaliert = $"Kind: {palChild.Versandeinheit}:{palChild.Belegjahr}"
			};
			TrackingQueue.Enqueue(trackingEvent2);
		}

		public void SetLadungstraeger(PaletteItem palItem, string ltKennzeichen)
		{
			SetLadungstraeger(
							_man.MainDevice.RealConnection(), 
							_man.MainDevice.RealTransaction(), 
							_man.Id, 
							palItem, ltKennzeichen);
		}


		/// <summary>
		/// Opens a KommBeleg for the given pallet and template through the KommBeleg manager with
		/// this client's connection and the current client year.
		/// </summary>
		public KommBeleg SetDestinationKommPalette(PaletteItem palette, PaletteItem templatePalette)
		{
			return KommBelegManager.SetDestinationPalette(
										_man.MainDevice.RealConnection(), 
										_man.MainDevice.RealTransaction(), 
										_man.Id, DateFunctions.ManJahr, 
										palette, templatePalette);
		}

		/// <summary>
		/// Adds a commissioned position through the KommBeleg manager. When the result pallet
		/// already has a place that differs from the quantity's place, a correction transfer of the
		/// quantity to the pallet's place is queued; a clone of the source position with that
		/// quantity is linked to it. The result pallet is recorded as a target, and the source
		/// pallet as a source only when it is a different pallet.
		/// </summary>
		public PalettePosItem AddKommPosition(
			ArtikelItem artikel,
			int auspraegungId,
			MengePositionItem menge,
			PalettePosItem sourcePalPos,
			Lagerwirkung lagerwirkung)
		{
			var resultPalpos = KommBelegManager.AddPosition(
														_man.MainDevice.RealConnection(),
														_man.MainDevice.RealTransaction(),
														_man.Id,
														artikel,
														auspraegungId,
														menge,
														sourcePalPos,
														lagerwirkung);

			if (resultPalpos.ParentPalette.LagerplatzID > 0
				&& resultPalpos.ParentPalette.LagerplatzID != menge.LagerPlatzId)
			{
				var varianteItem = artikel.Varianten.Find(v =>
					v.AuspraegungID == resultPalpos.AuspraegungID);
				var lagerBuchung = LagerbuchungProvider.CreateLagerbuchung(
					_man,
					PalettenCorrekturUmbuchungBewegungsart,
					artikel,
					varianteItem,
					menge,
					resultPalpos.ParentPalette.LagerplatzID.GetValueOrDefault(),
					false);

				// Without a booking the position is returned at once, before the source and target
				// pallets below are recorded.
				if (lagerBuchung == null)
					return resultPalpos;

				lagerBuchung.Referenz = Properties.Resources.InfoKommBelegUmbuchung;

				if (sourcePalPos != null)
				{
					var splitPalPos = sourcePalPos.Clone(true);
					splitPalPos.SetMenge(menge);
					PalettenDataLager.AddPalette(_man, splitPalPos.ParentPalette, lagerBuchung);
				}

				lagerBuchung.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
				_korrekturLagerBuchungen.Add(lagerBuchung);
			}

			if (!ZielPaletten.Contains(resultPalpos.ParentPalette.CollectionKey)) ZielPaletten.Add(resultPalpos.ParentPalette.CollectionKey);
			if ((sourcePalPos != null) && !QuellPaletten.Contains(sourcePalPos.ParentPalette.CollectionKey) && (resultPalpos.ParentPalette.CollectionKey != sourcePalPos.ParentPalette.CollectionKey)) QuellPaletten.Add(sourcePalPos.ParentPalette.CollectionKey);

			return resultPalpos;

		}

		/// <summary>
		/// Creates a booking of the given Bewegungsart for the position's article and variant on
		/// one place, queues it as a correction and registers a movement for the reference with
		/// that place as both source and target; nothing happens when no booking is created.
		/// </summary>
		void CreateLagerbuchung(string bewegungsart, PalettePosItem palettePos, PalPosReferenceItem palPosReference, MengePositionItem menge, int lagerplatzId)
		{
			var artikel = ArtikelData.Get(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, palettePos.Artikelnummer, true);
			var artikelVar = artikel.Varianten.FirstOrDefault(b => b.AuspraegungID == palettePos.AuspraegungID);

			var lagerBuchung = LagerbuchungProvider.CreateLagerbuchung(_man, bewegungsart, artikel, artikelVar, menge, lagerplatzId);
			if (lagerBuchung == null)
				return;

			_korrekturLagerBuchungen.Add(lagerBuchung);

			AddPalPosReference2Lagerbuchung(palPosReference, lagerBuchung, lagerplatzId, lagerplatzId, false);

			lagerBuchung.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
		}


		/// <summary>
		/// New stock job for the current employee, carrying the standard text for correction
		/// bookings.
		/// </summary>
		private LagerJob CreateLagerJob()
		{
			var job = LagerbuchungProvider.CreateLagerJob(_man, MitarbeiterNummer);
			job.Standardtext = Properties.Resources.InfoPalManagerLagerJobStandartText;
			return job;
		}

		/// <summary>
		/// Saves all pending corrections under one job, creating the job on the first save, with
		/// warnings handled per config and problems written to Errors. Then it stores the pallet
		/// links of every booking and empties the list. With nothing pending no job is created.
		/// </summary>
		private void SaveKorrekturLagerbuchungen()
		{
			if (_korrekturLagerBuchungen.Count == 0)
				return;

			if (LagerJobKorrekturbuchungen == null)
				LagerJobKorrekturbuchungen = CreateLagerJob();

			LagerbuchungProvider.SaveLagerbuchungen(_man, _korrekturLagerBuchungen, LagerJobKorrekturbuchungen, BehaviorConfig.IgnoreWarnungen, Errors, out int jobNummer, out int synonym);

			_korrekturLagerBuchungen.ForEach(b => PalettenDataLager.Insert(_man, b));
			_korrekturLagerBuchungen.Clear();
		}


		/// <summary>
		/// Detaches every master pallet that is not in stock from its parent. A null config counts
		/// as enabled, and only an explicit false setting skips the step.
		/// </summary>
		private void RemoveEmptyChildPaletten()
		{
			if (BehaviorConfig != null && !BehaviorConfig.RemoveEmptyChildPaletten)
				return;

			foreach (var pal in PalettenDataProvider._palettenStamm.Paletten.Where(p => !p.IstInBestand))
				RemovePaletteFromVater(pal);
		}

		/// <summary>
		/// Replays the pending movements on a cloned copy of the master pallets to find those moved
		/// as a whole. The result replaces the set entirely, so keys added earlier by
		/// PrepareUmbuchungPalette are dropped.
		/// </summary>
		private void DetectFullPalettenInProcess()
		{
			var simulator = new PalettenBewegungsSimulator();
			simulator.Simulate(PalettenBewegungen, PalettenDataProvider._palettenStamm.Paletten.Clone());

			_fullPalettenInProcess = simulator.FullPalettenInProcess;
		}

		public void Prepare()
		{
			Prepare(null, null);
		}

		public void Prepare(IEnumerable<ChargeItem> chargenCache)
		{
			Prepare(chargenCache, null);
		}

		/// <summary>
		/// Replays every registered movement against the master data. It adds the caches and
		/// detects whole-pallet moves, then for each entry syncs document properties, attaches
		/// whole pallets to their document or synchronizes the position through each source the
		/// entry carries. The result of the last branch is stored on the entry, and the list is
		/// cleared at the end.
		/// </summary>
		public void Prepare(IEnumerable<ChargeItem> chargenCache, IEnumerable<SeriennummerItem> seriennummernCache)
		{
			if (chargenCache != null)
				_chargenCache.AddRange(chargenCache);
			if (seriennummernCache != null)
				_seriennummernCache.AddRange(seriennummernCache);

			DetectFullPalettenInProcess();

			foreach (var bew in PalettenBewegungen)
			{
				PalettePosItem resultPalPos = null;

				UpdateAbfReference(bew);

				if (bew.PalPosRef == null)
				{
					// Belegbuchung
					if (bew.Beleg != null)
						AddVaterPalette2Beleg(bew.PaletteReference, bew.Beleg, bew.LagerWirkung);

					continue;
				}

				var palPos = GetPalettePos(bew.PalPosRef.Versandeinheit, bew.PalPosRef.Belegjahr, bew.PalPosRef.StID);
				var mengeItem = bew.PalPosRef.ToMengePosition();
				// The quantity's place starts as the pallet's current place and is replaced by a
				// positive target place. Example: pallet on 12 with target 30 gives 30, so
				// CheckKorrekturUmbuchung sees a mismatch; a null or zero target keeps 12.
				mengeItem.LagerPlatzId = palPos.ParentPalette.LagerplatzID.GetValueOrDefault();

				if (bew.ZielLagerplatz.GetValueOrDefault() > 0)
					mengeItem.LagerPlatzId = bew.ZielLagerplatz.GetValueOrDefault();

				if (bew.Lagerbuchung != null)
					resultPalPos = AddPalettePos2Lagerbuchung(palPos, mengeItem, bew.Lagerbuchung, bew.LagerWirkung, bew.QuellLagerplatz, bew.ZielLagerplatz);

				if (bew.Rueckmeldung != null)
				{
					resultPalPos = bew.IsExtract
						? ExtractPalettePosFromPpsRueckmeldung(palPos, mengeItem, bew.Rueckmeldung, bew.LagerWirkung, bew.QuellLagerplatz, bew.ZielLagerplatz)
						: AddPalettePos2PpsRm(palPos, mengeItem, bew.Rueckmeldung, bew.LagerWirkung, bew.QuellLagerplatz, bew.ZielLagerplatz);
				}

				if (bew.BelegPosition != null && bew.BelegStueckliste == null) // nur normalpos, weil für U höhere Ebenen nicht in Bestand, bzw. niemals Stück in Bestand
					resultPalPos = bew.IsExtract
						? ExtractPalettePosFromBelegPosition(palPos.Versandeinheit, palPos.Belegjahr, palPos.StID, bew.LagerWirkung, bew.BelegPosition)
						: AddPalettePos2BelegPosition(palPos, mengeItem, bew.BelegPosition, bew.LagerWirkung, bew.QuellLagerplatz, bew.ZielLagerplatz);

				if (bew.BelegStueckliste != null)
					resultPalPos = AddPalettePos2BelegStueckliste(palPos, mengeItem, bew.BelegStueckliste, bew.LagerWirkung, bew.QuellLagerplatz, bew.ZielLagerplatz);

				bew.PalPosResult = resultPalPos;
			}

			// Cleared so a later Prepare does not replay the same movements.
			PalettenBewegungen.Clear();
		}

		/// <summary>
		/// Uses the master of the pallet the movement refers to, through the position reference
		/// when present, otherwise through the whole-pallet reference.
		/// </summary>
		private void UpdateAbfReference(PaletteBewegung bew)
		{
			var pal = bew.PalPosRef == null
				? GetPaletteStamm(bew.PaletteReference.Versandeinheit, bew.PaletteReference.Belegjahr)
				: GetPaletteStamm(bew.PalPosRef.Versandeinheit, bew.PalPosRef.Belegjahr);

			// evt. sind Versandeinheit, Lagerplatz, Bereich oder Aktiv Flag schon gesetzt. Falls Beleg bebucht wird, dann Belegsereferenz synchronisieren.
			PalettenDataAbf.OverwriteBelegProperties(pal, bew.GetAbfBeleg());
			// wird auch bei Sammelpaletten gerufen, bei denen keine Belegreferenzen in den Palettenpositionen vorhanden sind.

			PalettenDataAbf.OverwriteBelegProperties(bew.PaletteReference, bew.GetAbfBeleg());
		}

		/// <summary>
		/// An invalid date is ignored and the time part is cut off. Only corrections still pending
		/// are changed, so this must run before ExecuteKorrekturLagerbuchungen.
		/// </summary>
		public void SetBewegungsdatumKorrekturLagerbuchungen(DateTime bewegungsdatum)
		{
			if (!DateTimeHelper.IsValidDate(bewegungsdatum))
				return;

			foreach (var b in _korrekturLagerBuchungen)
				b.Bewegungsdatum = bewegungsdatum.Date;
		}

		/// <summary>
		/// Saves the corrections queued since the last save.
		/// </summary>
		public void ExecuteKorrekturLagerbuchungen()
		{
			SaveKorrekturLagerbuchungen();
		}

		/// <summary>
		/// Detaches empty child pallets first, outside the transaction. Then it always opens its
		/// own transaction, parses each queued tracking event and lets the base class write
		/// everything. Failures are logged, rethrown and rolled back.
		/// </summary>
		public void Execute()
		{
			RemoveEmptyChildPaletten();

			var tracking = true;
			try
			{
				_man.MainDevice.GenericConnection.BeginTransaction();

				TrackingQueue.ForEach(t => t.Parse());
				Execute(_man.MainDevice.RealConnection(), 
					_man.MainDevice.RealTransaction());
				_man.MainDevice.GenericConnection.CommitTransaction();
				tracking = false;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
			finally
			{
				if (tracking)
					_man.MainDevice.GenericConnection.RollbackTransaction();
			}
		}

		#endregion Public Methods
	}
}
