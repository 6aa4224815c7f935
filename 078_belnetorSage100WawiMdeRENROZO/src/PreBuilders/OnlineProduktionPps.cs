/*
 * Prepares and books online production for MDE document positions that carry bill-of-material
 * sub-positions. During the build, Process types each position and walks its sub-positions depth
 * first. For each finished-report position it generates charges and serial numbers, creates a
 * production order (Fa Beleg), builds type-2 and type-6 Rueckmeldungen grouped into one GesamtFm
 * per reference, and creates pallets where none were scanned. Executing then persists everything
 * in a fixed order: save orders and back-fill their handles, insert charges and serials, execute
 * the reports, insert pallet PPS data, and end the orders. Shared state lives in _faBelege,
 * _gesamtfertigmeldungen and the builder's ChargenToInsertIfNotExists and
 * SeriennummernToInsertIfNotExists collections.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Data.Helper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Rueckmeldung = Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;
using ChargeData = belnetor.RENROZO.Chargen.ChargeData;
using ChargeGeneratorsFactory = belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.ChargeGeneratorsFactory;
using ChargeItem = belnetor.RENROZO.Chargen.ChargeItem;
using SeriennummerData = belnetor.RENROZO.Seriennummern.SeriennummerData;
using SeriennummerItem = belnetor.RENROZO.Seriennummern.SeriennummerItem;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
	// BEMERKUNG: Erstmals "erstelltes" Objekt in MdeBelegPosReferenz.Parameters mit Key "OnlineAuftragPaletteCreated"
	public partial class OnlineProduktionPps : IPreBuilder, IPreBuilderExecutable
	{
		/// <summary>
		/// Parameter key under which CreateAuftrag stores the created order on a position;
		/// PrepareMa, PrepareFm, PrepareGesamtFM and UpdateIds read the order back through this
		/// key.
		/// </summary>
		private const string OnlineFaBelegName = "OnlineFaBeleg";
		/// <summary>
		/// Counter name passed to GetAbaTan; PrepareGesamtFM draws one batch id per produced
		/// position with it.
		/// </summary>
		private const string GesamtRmBatchIdName = "abaGesamtRmBatchId";

		/// <summary>
		/// One GesamtFm per reference with nonzero MengeBasis, keyed by ToParameterReferenceString.
		/// PrepareGesamtFM fills it and PrepareMa/PrepareFm index into it, so it must be filled
		/// first or the indexer throws KeyNotFoundException.
		/// </summary>
		private readonly Dictionary<string, GesamtFm> _gesamtfertigmeldungen = new Dictionary<string, GesamtFm>();
		/// <summary>
		/// Orders created during Process, in creation order; SaveFa saves them and EndFa ends them.
		/// </summary>
		private readonly List<Beleg> _faBelege = new List<Beleg>();

		/// <summary>
		/// Assigned in Process only after the early-return guards pass.
		/// </summary>
		private Mandant _man;
		private MdeBuildBase _mdeBuilder;
		private RENROZO.Builders.IMdeBuildEnginePaletten _mdeBuilderPal;

		/// <summary>
		/// Manual means the article's own USER_ChargennummerRegel is used unchanged; Process
		/// overwrites this from the command parameter.
		/// </summary>
		private ChargennummerRegeln _chargennummerRegel = ChargennummerRegeln.Manual;
		private SeriennummerRegeln _seriennummerRegel = SeriennummerRegeln.Manual;
		private bool _createVerfallsdatumCharge = false;
		private bool _createVerfallsdatumSeriennummer = false;
		/// <summary>
		/// True for document marker GF1 or GF2; decides whether GesamtFm keeps its prepared reports
		/// and whether captured reports replace matching ones.
		/// </summary>
		private bool _mitGesamtFm = false;
		private bool _mitUnterbaugruppenBeiGesamtFm = false;
		/// <summary>
		/// Same GF1/GF2 test, but applied to the GesamtFmTypeBeiFaBeenden parameter that is used
		/// when orders are ended in EndFa.
		/// </summary>
		private bool _mitGesamtFmBeiFaBeenden = false;
		private bool _mitUnterbaugruppenBeiFaBeenden = false;

		private GesamtFmConfig _gesamtFmConfig;

		#region IPrebuilder
		/// <summary>
		/// Entry point during the build; it only records data and prepares objects, while all
		/// database writes except charge splitting and counter draws happen later in Executing.
		/// </summary>
		public void Process(MdeBuildBase mdeBuilder)
		{
			// The palette manager is required for pallet creation and bookings, so a builder
			// without this interface is rejected with ArgumentException.
			if (!(mdeBuilder is RENROZO.Builders.IMdeBuildEnginePaletten mdeBuilderPal))
				throw new ArgumentException(string.Format(Resources.ErrorArgumentInterfaceNotImlemented, "IMdeBuildEnginePaletten"));

			// Without a palette manager or with mode None, nothing is prepared and the fields stay
			// unset.
			if (mdeBuilderPal.PalettenManager == null) return;
			if (mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.None) return;

			_man = mdeBuilder.Mandant;
			_mdeBuilder = mdeBuilder;
			_mdeBuilderPal = mdeBuilderPal;

			// Both rule parameters are read as Int16 and cast straight to the enums.
			_chargennummerRegel = (ChargennummerRegeln)mdeBuilder.MdeBelegart.Command.GetParameter("ChargennummerRegel").ToInt16();
			_seriennummerRegel = (SeriennummerRegeln)mdeBuilder.MdeBelegart.Command.GetParameter("SeriennummerRegel").ToInt16();
			_createVerfallsdatumCharge = mdeBuilder.MdeBelegart.Command.GetParameter("CreateVerfallsdatum").ToBoolean();
			_createVerfallsdatumSeriennummer = mdeBuilder.MdeBelegart.Command.GetParameter("CreateVerfallsdatumSn").ToBoolean();
			// Comparison is case-insensitive through ToLower on both sides. For example, marker
			// "gf2" gives _mitGesamtFm true and _mitUnterbaugruppenBeiGesamtFm true, "GF1" gives
			// true and false, and any other marker gives false and false.
			string[] gfs = new[] { "GF2".ToLower(), "GF1".ToLower() };
			_mitGesamtFm = (gfs.Contains(mdeBuilder.VorbereiteterBeleg.Belegkennzeichen.ToLower()));
			_mitUnterbaugruppenBeiGesamtFm = (mdeBuilder.VorbereiteterBeleg.Belegkennzeichen.ToLower() == "GF2".ToLower());
			// The same GF1/GF2 decision, repeated for ending the order; ToLower is called on the
			// parameter result directly.
			string gesamtFmType = mdeBuilder.MdeBelegart.Command.GetParameter("GesamtFmTypeBeiFaBeenden");
			_mitGesamtFmBeiFaBeenden = (gfs.Contains(gesamtFmType.ToLower()));
			_mitUnterbaugruppenBeiFaBeenden = (gesamtFmType.ToLower() == "GF2".ToLower());
			_gesamtFmConfig = MdeBelegartHelper.GetGesamtFmConfig(_man, _mdeBuilder.MdeBelegart, _mdeBuilder.VorbereiteterBeleg.Belegdatum);

			PrepareMdePositionenToOnlineProduktion(mdeBuilder);

			// Top-level positions are walked from last to first. Each is typed with level 0 and,
			// unless it becomes Keine, is processed with level 1, so its direct sub-positions are
			// typed with level 2.
			for (int i = _mdeBuilder.VorbereiteterBeleg.Positionen.Count - 1; i >= 0; i--)
			{
				var pos = _mdeBuilder.VorbereiteterBeleg.Positionen[i];
				InitStuecklistenTypen(mdeBuilder, pos, 0);

				if (pos.StuecklistenTyp == MdeStuecklistenTypen.Keine) continue;
				PrepareOnlineProduktion(_man, _mdeBuilderPal, pos, null, 1);
			}

			// Runs once after every position is prepared, handing the palette manager all charges
			// and serials collected so far.
			_mdeBuilderPal.PalettenManager.Prepare(_mdeBuilder.ChargenToInsertIfNotExists.Values, _mdeBuilder.SeriennummernToInsertIfNotExists.Values);
		}

		public void Prepared() { }

		/// <summary>
		/// The order matters. SaveFa must run first because UpdateIds needs the saved order handles
		/// for charges and pallets before those charges are inserted. The reports reference the
		/// saved orders and charges. EndFa runs last, on orders that are already booked.
		/// </summary>
		public void Executing()
		{
			SaveFa();
			belnetor.Shared.Data.ChargeData.InsertIfNotExists(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _mdeBuilder.ChargenToInsertIfNotExists.Values);
			belnetor.Shared.Data.SeriennummerData.InsertIfNotExists(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _mdeBuilder.SeriennummernToInsertIfNotExists.Values);
			SaveRueckmeldungen();
			SaveRueckmeldungenPaletten();
			EndFa();
		}

		public void Executed() { }
		#endregion

		#region Private Funktionen

		/// <summary>
		/// For modes other than Ma and MaSn, a position with sub-positions becomes Fertigmeldung if
		/// StuecklistenModusRL &gt; 0, otherwise Rigid if StuecklistenModusPSL &gt; 0, and
		/// otherwise keeps its type. Separately, with RL == 1, a leaf below the top level becomes
		/// Keine and callers skip it. For example, a component leaf at level 2 with RL 1 is Keine,
		/// while a top-level leaf (level 0) is never reset by this second rule.
		/// </summary>
		private static void InitStuecklistenTypen(MdeBuildBase mdeBuilder, MdeBelegPosition pos, int level)
		{
			if (mdeBuilder.MdeBelegart.OnlineProduktionModus != MdeOnlineProduktionModus.Ma &&
				mdeBuilder.MdeBelegart.OnlineProduktionModus != MdeOnlineProduktionModus.MaSn &&
				pos.SubPositionen.Any())
			{
				if (mdeBuilder.MdeBelegart.StuecklistenModusRL > 0)
					pos.StuecklistenTyp = MdeStuecklistenTypen.Fertigmeldung;
				else if (mdeBuilder.MdeBelegart.StuecklistenModusPSL > 0)
					pos.StuecklistenTyp = MdeStuecklistenTypen.Rigid;
			}

			if (mdeBuilder.MdeBelegart.StuecklistenModusRL == 1 && level > 0 && !pos.SubPositionen.Any())
				pos.StuecklistenTyp = MdeStuecklistenTypen.Keine;
		}

		/// <summary>
		/// Erstellt einen Fa online für Position, welche automatisch angelegt werden mussten aufgrund von Ma's oder Rml's. Obwohl nicht produziert wird.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="mdeBuilder"></param>
		/// <param name="mdePos"></param>
		/// <param name="mdePalZiel"></param>
		/// <param name="level"></param>
		private void PrepareOnlineProduktion(Mandant man, RENROZO.Builders.IMdeBuildEnginePaletten mdeBuilder, MdeBelegPosition mdePos, MdeBelegPositionReferenzPal mdePalZiel, int level)
		{
			// Process passes the same object as both builder types, so this cast yields the
			// builder that InitStuecklistenTypen and IsNullMengeAllowed need.
			var mdeBuilderBase = mdeBuilder as MdeBuildBase;

			// Rekursiv Unterpsoitionen bestimmen
			foreach (var subPos in mdePos.SubPositionen)
			{
				InitStuecklistenTypen(mdeBuilderBase, subPos, level + 1);

				if (subPos.StuecklistenTyp == MdeStuecklistenTypen.Keine) continue;
				PrepareOnlineProduktion(man, mdeBuilder, subPos, mdePalZiel, level + 1);
			}

			// Rigid and other types stop after recursion; only Fertigmeldung positions get
			// charges, serials, an order and reports.
			if (mdePos.StuecklistenTyp != MdeStuecklistenTypen.Fertigmeldung) return;

			if (mdePos.Chargenpflicht > 0) mdePos.Referenzen.ForEach(PrepareCharge);
			if (mdePos.Nachweispflicht > 0) mdePos.Referenzen.ForEach(PrepareSeriennummern);

			// A Fertigmeldung position without sub-positions gets charges and serials but no order
			// or reports.
			if (mdePos.SubPositionen.Count == 0) return;
			// The order must exist before PrepareRms, which reads it back through
			// OnlineFaBelegName.
			CreateAuftrag(mdePos);
			PrepareRms(mdePos, mdeBuilderBase.IsNullMengeAllowed);
		}

		/// <summary>
		/// Called for every position after the orders are saved. It writes the order's handle into
		/// the first reference's created charge and into the pallet master of each pallet that
		/// PrepareFm created, then initialises release status and load carrier data for those
		/// pallets. Positions without an order are skipped.
		/// </summary>
		private void UpdateIds(MdeBelegPosition mdePos)
		{
			Beleg fa = mdePos.GetParameter<Beleg>(OnlineFaBelegName);
			if (fa == null) return;

			// Only the first reference's ChargeCreated is updated here; Kostenstelle and
			// Kostentraeger are filled only when empty.
			ChargeItem charge = mdePos.Referenzen[0].GetParameter<ChargeItem>("ChargeCreated");

			if (charge != null)
			{
				charge.FaBelId = fa.BelegHandle;
				// Fallback order: the order's own value if non-blank, otherwise the article's
				// value.
				if (string.IsNullOrWhiteSpace(charge.Kostenstelle)) charge.Kostenstelle = (!string.IsNullOrWhiteSpace(fa.Kostenstelle)) ? fa.Kostenstelle : fa.ArtikelItem(_man).Kostenstelle;
				if (string.IsNullOrWhiteSpace(charge.Kostentraeger)) charge.Kostentraeger = (!string.IsNullOrWhiteSpace(fa.Kostentraeger)) ? fa.Kostentraeger : fa.ArtikelItem(_man).Kostentraeger;
			}

			foreach (var mdeRef in mdePos.Referenzen)
			{
				// Set only by PrepareFm for references that had no scanned pallet; references with
				// scanned pallets are skipped.
				var palItem = mdeRef.GetParameter<PaletteItem>("OnlineAuftragPaletteCreated");
				if (palItem == null) continue;

				PaletteItem palItemStamm = _mdeBuilderPal.PalettenManager.GetPaletteStamm(palItem.Versandeinheit, palItem.Belegjahr);
				palItemStamm.ProdAuftragNr = fa.BelegHandle;

				// Copies the whole collected set at this moment, not only this reference's charges
				// and serials.
				var chargen = new List<belnetor.Shared.Data.ChargeItem>();
				chargen.AddRange(_mdeBuilder.ChargenToInsertIfNotExists.Values);

				var sn = new List<belnetor.Shared.Data.SeriennummerItem>();
				sn.AddRange(_mdeBuilder.SeriennummernToInsertIfNotExists.Values);

				PaletteDataFunctions.InitFreigabeStatus(
					_man.MainDevice.RealConnection(),
					_man.MainDevice.RealTransaction(),
					_man.Id,
					_man.GetMitarbeiternummer(mdePos.Parent.MdeErfasser),
					palItemStamm,
					chargen,
					sn
				);

				// Uses the ProdAuftragNr just assigned above.
				PaletteDataFunctions.InitLadungstraegerCyreren(
					_man.MainDevice.RealConnection(),
					_man.MainDevice.RealTransaction(),
					_man.Id,
					palItemStamm.ProdAuftragNr.GetValueOrDefault(),
					palItemStamm
				);
			}
		}
		#endregion

		#region ObjektVorbereitung

		/// <summary>
		/// Erstellt einen Fa Auftrag für eine Position.
		/// </summary>
		/// <param name="mdePos"></param>
		private void CreateAuftrag(MdeBelegPosition mdePos)
		{
			// The first reference alone supplies the cause and the charge data written into the
			// order's user fields.
			var mdePosRef = mdePos.Referenzen[0];
			BelegVerursacher verursacher = GetFaVerursacher(mdePosRef);

			Beleg aktuellerFaBeleg = new OnlinePpsManager(_man).CreateAktuellFaBeleg(mdePos.Artikelnummer, mdePos.AuspraegungID, verursacher, _mitUnterbaugruppenBeiFaBeenden, mdePos.Parent.Standort);
			// Date part of Belegdatum; a null Belegdatum gives default(DateTime).Date.
			aktuellerFaBeleg.UserDefinedFields["USER_MDEAutoAnalgeDatum"].Value = mdePos.Parent.Belegdatum.GetValueOrDefault().Date;
			if (mdePos.Chargenpflicht != 0)
			{
				aktuellerFaBeleg.UserDefinedFields["USER_MDEAutoAnlageCharge"].Value = mdePosRef.Chargen.FirstOrDefault()?.Charge;
				// Expiry is copied only when the first charge's date is valid; the charge number
				// is written both as auto-created charge and as pallet template.
				if (mdePosRef.Chargen.FirstOrDefault()?.Verfallsdatum.IsValidDate() == true) aktuellerFaBeleg.UserDefinedFields["USER_MDEAutoAnlageVerfallsdatum"].Value = mdePosRef.Chargen.FirstOrDefault()?.Verfallsdatum;
				aktuellerFaBeleg.UserDefinedFields["USER_ChargePalVorlage"].Value = mdePosRef.Chargen.FirstOrDefault()?.Charge;
			}

			// Only without a VK cause is Fertigungsmenge set here, from the position's MengeBasis
			// converted to the EINHEIT unit; in both cases Sollmenge copies Fertigungsmenge before
			// Recalc.
			if (verursacher == null) aktuellerFaBeleg.Fertigungsmenge = new MengenCalculator(mdePos.ArtikelItem).GetMenge(mdePos.MengeBasis.GetValueOrDefault(), ArtikelMengenart.EINHEIT, false);
			aktuellerFaBeleg.Sollmenge = aktuellerFaBeleg.Fertigungsmenge;

			aktuellerFaBeleg.Recalc();

			_faBelege.Add(aktuellerFaBeleg);
			mdePos.SetParameter(OnlineFaBelegName, aktuellerFaBeleg);
		}

		/// <summary>
		/// A cause is built only for references with ReferenzBelPosID &gt; 0 and ReferenzTyp "VK";
		/// otherwise null is returned. Menge is the converted EINHEIT quantity, MengeBasis stays
		/// raw, and a missing VorPosID becomes 0.
		/// </summary>
		private BelegVerursacher GetFaVerursacher(MdeBelegPositionReferenz posRef)
		{
			BelegVerursacher verursacher = null;

			if (posRef.ReferenzBelPosID > 0 && posRef.ReferenzTyp == "VK")
			{
				verursacher = new BelegVerursacher
				{
					Menge = new MengenCalculator(posRef.Parent.ArtikelItem).GetMenge(posRef.MengeBasis.GetValueOrDefault(), ArtikelMengenart.EINHEIT, false),
					MengeBasis = posRef.MengeBasis.GetValueOrDefault(),
					VerursacherTyp = DispositionBedarfsverursacher.Leer,
					VerursacherHandle = posRef.ReferenzBelPosID,
					VerursacherSubHandle = posRef.VorPosID.GetValueOrDefault()
				};
			}

			return verursacher;
		}

		/// <summary>
		/// Ensures exactly one charge entry exists on the reference and sets its Menge to the
		/// reference's MengeBasis. A number is generated only when the entry is empty. While
		/// generating, the article's USER_ChargennummerRegel is temporarily set to the configured
		/// rule and then restored. For example, if the article has rule X and ProductionCapacityT15
		/// is configured, the field reads T15 during generation, so PrepareChargeFromMa takes the
		/// T15 path, and is then set back to X.
		/// </summary>
		private void PrepareCharge(MdeBelegPositionReferenz posRef)
		{
			if (posRef.Parent.Chargenpflicht == 0) return;

			if (!posRef.Chargen.Any()) posRef.AddCharge(null, 0m);

			var posRefCh = posRef.Chargen[0];
			posRefCh.Menge = posRef.MengeBasis;

			// An existing charge number is kept; only its quantity was updated above.
			if (!string.IsNullOrEmpty(posRefCh.Charge)) return;

			ChargennummerRegeln originalLotReg = (ChargennummerRegeln)posRef.Parent.ArtikelItem.UserDefinedFields["USER_ChargennummerRegel"].GetValue<int>().GetValueOrDefault();
			if (_chargennummerRegel != ChargennummerRegeln.Manual && originalLotReg != _chargennummerRegel)
				posRef.Parent.ArtikelItem.UserDefinedFields["USER_ChargennummerRegel"].Value = (int)_chargennummerRegel;

			// The rule-based generator runs only when no component charge could be taken over.
			if (!PrepareChargeFromMa(posRef, posRefCh)) PrepareChargeFromRegeln(posRef, posRefCh);

			if (_chargennummerRegel != ChargennummerRegeln.Manual && originalLotReg != _chargennummerRegel)
				posRef.Parent.ArtikelItem.UserDefinedFields["USER_ChargennummerRegel"].Value = (int)originalLotReg;
		}

		/// <summary>
		/// Applies only under rule ProductionCapacityT15. The source charge is taken from
		/// sub-positions that match a resource flagged USER_UebernahmeChargeInFertigartikel;
		/// without such resources it is the first sub-position's first charge in Maql/MaqlSn. Modes
		/// Rml, RmlSn, MaSn and Ma throw, and any other mode returns false. The source charge is
		/// then cloned, re-targeted to the finished article, and split.
		/// </summary>
		private bool PrepareChargeFromMa(MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzCh refCh)
		{
			var lotReg = (ChargennummerRegeln)posRef.Parent.ArtikelItem.UserDefinedFields["USER_ChargennummerRegel"].GetValue<int>().GetValueOrDefault();
			if (lotReg != ChargennummerRegeln.ProductionCapacityT15)
				return false; // Nur Ma's sollen paletten-/auftragsspezifische Chargen ausgeben

			// The filtered sequence is deferred, so GetRessourcen and the filter are evaluated
			// again on each Any call below.
			var ressourcen = PpsRessourcenProvider.GetRessourcen(_man, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, null)
				.Where(r => r.UserDefinedFields["USER_UebernahmeChargeInFertigartikel"].Value.ToBoolean());

			MdeBelegPositionReferenzCh mdeMaChargeRefCh = null;

			if (ressourcen.Any())
			{
				mdeMaChargeRefCh = posRef.Parent.SubPositionen
					.Where(p => ressourcen.Any(r => r.Ressourcenummer == p.Artikelnummer && r.AuspraegungID == p.AuspraegungID))
					.SelectMany(p => p.Referenzen)
					.SelectMany(r => r.Chargen)
					.FirstOrDefault();
			}
			else if (_mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.Maql || _mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.MaqlSn)
			{
				if (posRef.Parent.SubPositionen.Any())
					mdeMaChargeRefCh = posRef.Parent.SubPositionen[0].Referenzen.SelectMany(r => r.Chargen).FirstOrDefault();
			}
			else if (_mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.Rml ||
					 _mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.RmlSn ||
					 _mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.MaSn ||
					 _mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.Ma)
			{
				throw new OfficeLineException(Resources.ErrorOnlinePpsFailedInitStCharge);
			}

			// False makes PrepareCharge fall back to PrepareChargeFromRegeln.
			if (mdeMaChargeRefCh == null) return false;

			//Bei einer Chargenpflicht mit chargenexternen Komponenten (RML) aber einer Rückmeldung/Fertigmeldung funktioniert so das Charge verschmelzen auch wenn FA's online gleich mittels Auftrag beendet werden
			ChargeItem maCharge = ChargeData.Get(_man.MainDevice.RealConnection(), _man.Id, mdeMaChargeRefCh.Parent.Parent.Artikelnummer, mdeMaChargeRefCh.Parent.Parent.AuspraegungID, mdeMaChargeRefCh.Charge, _man.MainDevice.RealTransaction()).ShortClone();
			maCharge.Artikel = refCh.Parent.Parent.Artikelnummer; //Die Production Capacity Ressource kann verschiedene andere Artikel haben, aber wir sollten die übergeordnete Charge auch online erscheinen lassen.
			maCharge.AuspraegungId = refCh.Parent.Parent.AuspraegungID;
			maCharge.ErstelltDatum = DateTime.Now;
			// The charge returned by Split replaces the clone, and its number is what the
			// reference receives.
			maCharge = ChargeData.Split(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, maCharge, false);
			// Expiry precedence: a valid expiry on the finished reference wins. Otherwise, with
			// _createVerfallsdatumCharge, a new MHD is generated and the component reference's
			// expiry is cleared; without it, the loaded charge's expiry is kept.
			if (refCh.Verfallsdatum.GetValueOrDefault().IsValidDateTime()) //Pro-Charge-in-Maproduktion-un/-suchbare Verfallsdatum (siehe Mde.JobCharge)
				maCharge.Verfallsdatum = refCh.Verfallsdatum.GetValueOrDefault();
			else
			{
				if (_createVerfallsdatumCharge) mdeMaChargeRefCh.Verfallsdatum = null;
				maCharge.Verfallsdatum = _createVerfallsdatumCharge
					? belnetor.RENROZO.Chargen.MhdGeneratorsFactory.GenerateMhd(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), refCh.Parent.Parent.ArtikelItem, maCharge)
					: maCharge.Verfallsdatum;
			}

			refCh.Charge = maCharge.Charge;
			refCh.Verfallsdatum = maCharge.Verfallsdatum;
			// UpdateIds reads ChargeCreated after the order is saved in order to set FaBelId.
			posRef.SetParameter("ChargeCreated", maCharge);
			// Keyed by CollectionKey; the first charge for a key wins, and later duplicates are
			// not added.
			if (!_mdeBuilder.ChargenToInsertIfNotExists.ContainsKey(maCharge.CollectionKey)) _mdeBuilder.ChargenToInsertIfNotExists.Add(maCharge.CollectionKey, maCharge);
			return true;
		}

		/// <summary>
		/// A null result from the generator leaves the reference charge empty. Expiry: a valid
		/// reference expiry wins. Otherwise, when _createVerfallsdatumCharge is off, the earliest
		/// expiry from the bill of material is used; if the date is still invalid, an MHD is
		/// generated. With the flag on, the generator's date is kept if valid, else an MHD is
		/// generated.
		/// </summary>
		private void PrepareChargeFromRegeln(MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzCh refCh)
		{
			ChargeItem charge = ChargeGeneratorsFactory.GenerateCharge(_man, posRef.Parent.ArtikelItem, posRef.Parent.AuspraegungID);
			if (charge == null) return;

			if (!refCh.Verfallsdatum.GetValueOrDefault().IsValidDateTime())
			{
				if (!_createVerfallsdatumCharge) charge.Verfallsdatum = GetMinVerfallsdatumFromMdeStueckliste(posRef.Parent);
				if (!charge.Verfallsdatum.GetValueOrDefault().IsValidDateTime()) charge.Verfallsdatum = belnetor.RENROZO.Chargen.MhdGeneratorsFactory.GenerateMhd(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), posRef.Parent.ArtikelItem, charge);
			}
			else
			{
				charge.Verfallsdatum = refCh.Verfallsdatum.GetValueOrDefault();
			}

			refCh.Charge = charge.Charge;
			refCh.Verfallsdatum = charge.Verfallsdatum;
			posRef.SetParameter("ChargeCreated", charge);
			if (!_mdeBuilder.ChargenToInsertIfNotExists.ContainsKey(charge.CollectionKey)) _mdeBuilder.ChargenToInsertIfNotExists.Add(charge.CollectionKey, charge);
		}

		/// <summary>
		/// Entry count is MengeBasis truncated to int, with 0 treated as 1. For example, 3.7 gives
		/// 3 empty entries and 0 gives 1. Entries are added only if the reference has none. The
		/// loop stops at the first entry that already has a number, leaving later entries as they
		/// are. The article's USER_SeriennummerRegel is overridden and restored around each entry.
		/// </summary>
		private void PrepareSeriennummern(MdeBelegPositionReferenz posRef)
		{
			if (posRef.Parent.Nachweispflicht == 0) return;

			int qty = 0;
			if (posRef.MengeBasis.GetValueOrDefault() == 0) qty = 1;
			else qty = (int)posRef.MengeBasis.GetValueOrDefault();

			if (!posRef.Serien.Any())
			{
				for (int i = 0; i < qty; i++) posRef.AddSeriennummer(null);
			}

			foreach (MdeBelegPositionReferenzSn posRefSn in posRef.Serien)
			{
				if (!string.IsNullOrEmpty(posRefSn.Seriennummer)) return;

				SeriennummerRegeln originalSn = (SeriennummerRegeln)posRef.Parent.ArtikelItem.UserDefinedFields["USER_SeriennummerRegel"].GetValue<int>().GetValueOrDefault();
				if (_seriennummerRegel != SeriennummerRegeln.Manual && originalSn != _seriennummerRegel)
					posRef.Parent.ArtikelItem.UserDefinedFields["USER_SeriennummerRegel"].Value = (int)_seriennummerRegel;

				if (!PrepareSeriennummerFromMa(posRef, posRefSn)) PrepareSeriennummerFromRegeln(posRef, posRefSn);

				if (_seriennummerRegel != SeriennummerRegeln.Manual && originalSn != _seriennummerRegel)
					posRef.Parent.ArtikelItem.UserDefinedFields["USER_SeriennummerRegel"].Value = (int)originalSn;
			}
		}

		/// <summary>
		/// Mirrors PrepareChargeFromMa for serials: rule ProductionCapacityT15, resources flagged
		/// USER_UebernahmeSeriennummerInFertigartikel, the first sub-position's first serial in
		/// Maql/MaqlSn, and an exception in Rml, RmlSn, MaSn and Ma.
		/// </summary>
		private bool PrepareSeriennummerFromMa(MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzSn refSn)
		{
			var lotReg = (SeriennummerRegeln)posRef.Parent.ArtikelItem.UserDefinedFields["USER_SeriennummerRegel"].GetValue<int>().GetValueOrDefault();
			if (lotReg != SeriennummerRegeln.ProductionCapacityT15)
				return false; // Nur Ma's sollen paletten-/auftragsspezifische Seriennummern ausgeben

			var ressourcen = PpsRessourcenProvider.GetRessourcen(_man, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, null)
				.Where(r => r.UserDefinedFields["USER_UebernahmeSeriennummerInFertigartikel"].Value.ToBoolean());

			MdeBelegPositionReferenzSn mdeMaSnRefSn = null;
			if (ressourcen.Any())
			{
				mdeMaSnRefSn = posRef.Parent.SubPositionen
					.Where(p => ressourcen.Any(r => r.Ressourcenummer == p.Artikelnummer && r.AuspraegungID == p.AuspraegungID))
					.SelectMany(p => p.Referenzen)
					.SelectMany(r => r.Serien)
					.FirstOrDefault();
			}
			else if (_mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.Maql || _mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.MaqlSn)
			{
				if (posRef.Parent.SubPositionen.Any())
					mdeMaSnRefSn = posRef.Parent.SubPositionen[0].Referenzen.SelectMany(r => r.Serien).FirstOrDefault();
			}
			else if (_mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.Rml ||
					 _mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.RmlSn ||
					 _mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.MaSn ||
					 _mdeBuilder.MdeBelegart.OnlineProduktionModus == MdeOnlineProduktionModus.Ma)
			{
				throw new OfficeLineException(Resources.ErrorOnlinePpsFailedInitStSeriennummer);
			}

			if (mdeMaSnRefSn == null) return false;

			// The component's serial is loaded by its own article, variant and number, cloned,
			// re-targeted to the finished article, and split; the split result is kept.
			SeriennummerItem maSn = SeriennummerData.Get(_man.MainDevice.RealConnection(), _man.Id, mdeMaSnRefSn.Parent.Parent.Artikelnummer, mdeMaSnRefSn.Parent.Parent.AuspraegungID, mdeMaSnRefSn.Seriennummer, _man.MainDevice.RealTransaction()).ShortClone();
			maSn.Artikelnummer = refSn.Parent.Parent.Artikelnummer; //Die Production Capacity Ressource kann verschiedene andere Artikel haben, aber wir sollten die übergeordnete Seriennummer auch online erscheinen lassen.
			maSn.AuspraegungId = refSn.Parent.Parent.AuspraegungID;
			maSn.ErstelltDatum = DateTime.Now;
			maSn = SeriennummerData.Split(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, maSn, false);
			if (refSn.Verfallsdatum.GetValueOrDefault().IsValidDateTime()) //Pro-Seriennummer-in-Maproduktion-un/-suchbare Verfallsdatum (siehe Mde.JobSerialNumber)
				maSn.Verfallsdatum = refSn.Verfallsdatum.GetValueOrDefault();
			else
			{
				if (_createVerfallsdatumSeriennummer) mdeMaSnRefSn.Verfallsdatum = null;
				maSn.Verfallsdatum = _createVerfallsdatumSeriennummer
					? belnetor.RENROZO.Seriennummern.MhdGeneratorsFactory.GenerateMhd(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), refSn.Parent.Parent.ArtikelItem, maSn)
					: maSn.Verfallsdatum;
			}

			refSn.Seriennummer = maSn.Seriennummer;
			refSn.Verfallsdatum = maSn.Verfallsdatum;
			// Unlike the charge path, the serial's Charge is also copied into the reference entry.
			refSn.Charge = maSn.Charge;
			posRef.SetParameter("SeriennummerCreated", maSn);
			if (!_mdeBuilder.SeriennummernToInsertIfNotExists.ContainsKey(maSn.CollectionKey)) _mdeBuilder.SeriennummernToInsertIfNotExists.Add(maSn.CollectionKey, maSn);
			return true;
		}

		/// <summary>
		/// Requests one serial from the generator; a null result leaves the entry without a number.
		/// Expiry precedence matches PrepareChargeFromRegeln, using
		/// _createVerfallsdatumSeriennummer.
		/// </summary>
		private void PrepareSeriennummerFromRegeln(MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzSn refSn)
		{
			SeriennummerItem sn = SeriennummerGeneratorsFactory.GenerateSeriennummern(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), posRef.Parent.ArtikelItem, posRef.Parent.AuspraegungID, 1)?.First();
			if (sn == null) return;

			if (!refSn.Verfallsdatum.GetValueOrDefault().IsValidDateTime())
			{
				if (!_createVerfallsdatumSeriennummer) sn.Verfallsdatum = GetMinVerfallsdatumFromMdeStueckliste(posRef.Parent);
				if (!sn.Verfallsdatum.GetValueOrDefault().IsValidDateTime()) sn.Verfallsdatum = belnetor.RENROZO.Seriennummern.MhdGeneratorsFactory.GenerateMhd(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), posRef.Parent.ArtikelItem, sn);
			}
			else
			{
				sn.Verfallsdatum = refSn.Verfallsdatum.GetValueOrDefault();
			}

			refSn.Seriennummer = sn.Seriennummer;
			refSn.Verfallsdatum = sn.Verfallsdatum;
			refSn.Charge = sn.Charge;
			posRef.SetParameter("SeriennummerCreated", sn);
			if (!_mdeBuilder.SeriennummernToInsertIfNotExists.ContainsKey(sn.CollectionKey)) _mdeBuilder.SeriennummernToInsertIfNotExists.Add(sn.CollectionKey, sn);
		}

		/// <summary>
		/// PrepareGesamtFM must run first because it creates the dictionary entries that PrepareMa
		/// and PrepareFm index. Sub-positions are cleared after their type-2 reports are built, and
		/// the type is set to Keine, so a parent sees this position as a leaf with charges.
		/// </summary>
		private void PrepareRms(MdeBelegPosition mdePos, bool isNullMengeAllowed)
		{
			#region Prepare Recalc GesamtFM

			if (mdePos.StuecklistenTyp != MdeStuecklistenTypen.Fertigmeldung) return;

			PrepareGesamtFM(mdePos);
			PrepareMa(mdePos, isNullMengeAllowed);

			mdePos.SubPositionen.Clear();
			PrepareFm(mdePos, isNullMengeAllowed);

			mdePos.StuecklistenTyp = MdeStuecklistenTypen.Keine;
			#endregion
		}

		/// <summary>
		/// Erstellt einen Ma.
		/// </summary>
		/// <param name="mdePos"></param>
		private void PrepareMa(MdeBelegPosition mdePos, bool isNullMengeAllowed)
		{
			// For each sub-position of type AutomatischeRm, every reference yields a type-2 report
			// for its quantity at its storage place. All of them go into the GesamtFm keyed by the
			// parent's first reference, so that first reference needs a nonzero MengeBasis to have
			// an entry.
			Beleg fa = mdePos.GetParameter<Beleg>(OnlineFaBelegName);

			foreach (var posRm in mdePos.SubPositionen.Where(x => x.PosType == MdePositionsType.AutomatischeRm))
			{
				GesamtFm gesamtFm = _gesamtfertigmeldungen[mdePos.Referenzen[0].ToParameterReferenceString()];

				foreach (var refRm in posRm.Referenzen)
				{
					Rueckmeldung rm = RueckmeldungProvider.CreateRueckmeldung(
						_man,
						fa,
						2,
							refRm.Parent.ArtikelItem,
							refRm.Parent.ArtikelVariantenItem,
							refRm.ToMengePositionItem(refRm.Parent.LagerPlatzID),
							isNullMengeAllowed
					);

					// A null report is skipped, and its pallets are then not booked.
					if (rm == null) continue;

					rm.Mitarbeiternummer = PpsFunctions.Mitarbeiternummer(_man, refRm.Parent.Parent.MdeErfasser);
					// A batch id of 0 means no batch is attached.
					if (gesamtFm.BatchId != 0) rm.SetBatchId(_man, gesamtFm.BatchId);
					BuildPpsData.SetMdePosReferenceToRm(refRm, rm);
					BuildPpsData.SetAbweichendesErfassungsdatum(refRm.Parent, rm);
					AddRueckmeldungToGesamtFM(gesamtFm, rm);

					foreach (var pal in refRm.Paletten.Where(p => p.PalettePosition() != null))  // Storniertes Palettenobjekt bei RML vorhanden. nur PosRef.Paletten mit mengenbehaftetem AbaRVBPalettePosition abnatschen
					{
						PalettePosItem palPos = pal.PalettePosition();
						// The pallet position takes the report reference's quantity before it is
						// linked to the report.
						palPos.SetMenge(refRm.ToMengePositionItem(refRm.Parent.LagerPlatzID));

						// The last argument is true when the pallet was scanned without a
						// Versandeinheit.
						belnetor.Sage100.Wawi.RENROZO.Paletten.PaletteBewegung pb = _mdeBuilderPal.PalettenManager.AddPalPosReference2PpsRm(palPos.ToPalPosReference(), rm, refRm.Parent.HerkunftsLPKennung, refRm.Parent.LagerPlatzID, (pal.GescanntMitVersandeinheit == null));
						pal.SetPaletteBewegung(pb);  //Für ParserWert Mde_Palette_ErstellterPPSBelegHandle, Mde_Palette_ErstellterPPSBelegPosition

						// Zerschneiden der Palettenposition soll nicht doppelt sein. Abnatschen ist aber gewünscht, damit man sehr wohl sehen kann wo diese gescannt wurde in den Belegtrasen der Betriebsdatenerfassung
						rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;  // Neue Eigenschaft (gescannte Umbuchung ist auch in Standort vorhanden. Hier aber auch für bestehende Automatische Palettenumbuchung nicht im Standort und div. Funktionalität anpassen...
					}
				}
			}
		}

		/// <summary>
		/// For each reference with nonzero MengeBasis, a type-6 report goes into that reference's
		/// GesamtFm. A reference without scanned pallets gets a new pallet, whose release status is
		/// initialised from all charges and serials collected so far. That pallet is stored for
		/// UpdateIds and attached, so the loop below books it like a scanned one.
		/// </summary>
		private void PrepareFm(MdeBelegPosition mdePos, bool isNullMengeAllowed)
		{
			Beleg fa = mdePos.GetParameter<Beleg>(OnlineFaBelegName);
			foreach (var mdePosRef in mdePos.Referenzen.Where(b => b.MengeBasis.GetValueOrDefault() != 0))
			{
				GesamtFm gesamtFm = _gesamtfertigmeldungen[mdePosRef.ToParameterReferenceString()];

				Rueckmeldung rm = RueckmeldungProvider.CreateRueckmeldung(
						_man,
						fa,
						6,
						mdePosRef.Parent.ArtikelItem,
						mdePosRef.Parent.ArtikelVariantenItem,
						mdePosRef.ToMengePositionItem(mdePosRef.Parent.LagerPlatzID),
						isNullMengeAllowed
					);

				if (rm == null) continue;

				rm.Mitarbeiternummer = PpsFunctions.Mitarbeiternummer(_man, mdePosRef.Parent.Parent.MdeErfasser);
				if (gesamtFm.BatchId != 0) rm.SetBatchId(_man, gesamtFm.BatchId);
				BuildPpsData.SetMdePosReferenceToRm(mdePosRef, rm);
				BuildPpsData.SetAbweichendesErfassungsdatum(mdePosRef.Parent, rm);
				AddRueckmeldungToGesamtFM(gesamtFm, rm);

				if (!mdePosRef.Paletten.Any())
				{
					var charge = new List<belnetor.Shared.Data.ChargeItem>();
					_mdeBuilder.ChargenToInsertIfNotExists.Values.ToList().ForEach(c => charge.Add(c));
					var sn = new List<belnetor.Shared.Data.SeriennummerItem>();
					_mdeBuilder.SeriennummernToInsertIfNotExists.Values.ToList().ForEach(s => sn.Add(s));
					// New pallet for the position's article and variant, with the reference
					// quantity at the position's storage place.
					var pal = _mdeBuilderPal.PalettenManager.CreatePalette(mdePos.ArtikelItem, mdePos.AuspraegungID, mdePosRef.ToMengePositionItem(mdePos.LagerPlatzID)); //frei, online-is-anf-neu
					var palstamm = _mdeBuilderPal.PalettenManager.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr);

					PaletteDataFunctions.InitFreigabeStatus(
						_man.MainDevice.RealConnection(),
						_man.MainDevice.RealTransaction(),
						_man.Id,
						_mdeBuilderPal.PalettenManager.MitarbeiterNummer,
						palstamm,
						charge,
						sn
					);

					pal.FreigabeStatus = palstamm.FreigabeStatus;  // Für ParserWert Mde_Palette_FreigabeStatus in Ma/Plausipalette

					// The order handle exists only after SaveFa, so UpdateIds later finds the
					// pallet through this parameter.
					mdePosRef.SetParameter("OnlineAuftragPaletteCreated", pal); //sichert den Palettenstamm für den BelegHandle, welcher erst nachträglich bestimmt wird.
					// Attached with its first position's StID; SetPalettePosition makes
					// PalettePosition() non-null, so the loop below includes this pallet.
					MdeBelegPositionReferenzPal mdePalette = mdePosRef.AddPalette(pal.Versandeinheit, pal.Belegjahr, pal.Positionen[0].StID);
					mdePalette.SetPalettePosition(pal.Positionen[0], _mdeBuilderPal.PalettenManager); // Sichert Palette.Positionen[0] falls es Umbuchungen darauf gibt
				}

				foreach (var p in mdePosRef.Paletten.Where(p => p.PalettePosition() != null))
				{
					PalettePosItem palPos = p.PalettePosition();
					palPos.SetMenge(mdePosRef.ToMengePositionItem(mdePosRef.Parent.LagerPlatzID));
					belnetor.Sage100.Wawi.RENROZO.Paletten.PaletteBewegung pb = _mdeBuilderPal.PalettenManager.AddPalPosReference2PpsRm(palPos.ToPalPosReference(), rm, mdePosRef.Parent.HerkunftsLPKennung, mdePosRef.Parent.LagerPlatzID, (p.GescanntMitVersandeinheit == null));

					p.SetPaletteBewegung(pb);

					// Zerschneiden der Palettenposition soll nicht doppelt sein. Abnatschen ist aber gewünscht, damit man sehr wohl sehen kann wo diese gescannt wurde in den Belegtrasen der Betriebsdatenerfassung
					rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1; // Neue Eigenschaft (gescannte Umbuchung ist auch in Standort vorhanden. Hier aber auch für bestehende Automatische Palettenumbuchung nicht im Standort und div. Funktionalität anpassen...
				}
			}
		}

		/// <summary>
		/// One batch id is drawn per position and shared by the GesamtFm of all its nonzero
		/// references. For example, references with MengeBasis 5 and 0 yield a single entry.
		/// Without GF1/GF2 the prepared reports are cleared, so only reports added later remain. A
		/// repeated reference key makes Add throw.
		/// </summary>
		private void PrepareGesamtFM(MdeBelegPosition mdePos)
		{
			Beleg fa = mdePos.GetParameter<Beleg>(OnlineFaBelegName);

			int batchId = _man.MainDevice.GetAbaTan(_man.Id, null, GesamtRmBatchIdName, 1);

			foreach (var mdePosRef in mdePos.Referenzen.Where(b => b.MengeBasis.GetValueOrDefault() != 0))
			{
				GesamtFm gesamtFm = new GesamtFm(_man)
				{
					Config = _gesamtFmConfig,
					BatchId = batchId,
					MitUnterbaugruppenFertigmelden = _mitUnterbaugruppenBeiGesamtFm
				};

				// Quantity is converted to the EINHEIT unit before it is passed to Prepare.
				decimal qty = new MengenCalculator(mdePosRef.Parent.ArtikelItem).GetMenge(mdePosRef.MengeBasis.GetValueOrDefault(), ArtikelMengenart.EINHEIT, false);

				gesamtFm.Prepare(fa, qty, mdePos.ArtikelItem, mdePos.ArtikelVariantenItem);
				if (!_mitGesamtFm) gesamtFm.Rueckmeldungen.Clear();

				_gesamtfertigmeldungen.Add(mdePosRef.ToParameterReferenceString(), gesamtFm);
			}
		}

		/// <summary>
		/// With GesamtFm on, a prepared report with the same type, article and variant handle is
		/// replaced by the captured one. For example, a prepared type-6 report for article A gives
		/// way to the type-6 report built from the MDE reference. With GesamtFm off, the report is
		/// simply appended.
		/// </summary>
		private void AddRueckmeldungToGesamtFM(GesamtFm gesamtFm, Rueckmeldung rm)
		{
			if (_mitGesamtFm)
			{
				Rueckmeldung findRm = gesamtFm.Rueckmeldungen.FirstOrDefault(r => r.RueckmeldungTyp == rm.RueckmeldungTyp && r.Artikelnummer == rm.Artikelnummer && r.AuspraegungsHandle == rm.AuspraegungsHandle);

				//nur Fm zulässig für GF2
				if (findRm != null) gesamtFm.Rueckmeldungen.Remove(findRm);
			}
			gesamtFm.Rueckmeldungen.Add(rm);
		}

		/// <summary>
		/// Returns the earliest valid expiry in a bill-of-material subtree. Fertigmeldung and Rigid
		/// positions recurse into sub-positions. Keine positions read each charge: a numbered
		/// charge's expiry is loaded from the database, an unnumbered one uses its own valid date.
		/// Invalid dates are ignored. For example, a child charge with an earlier date replaces a
		/// later one found before it.
		/// </summary>
		private DateTime? GetMinVerfallsdatumFromMdeStueckliste(MdeBelegPosition mdePos)
		{
			DateTime? verfallsdatum = null;
			if (mdePos.StuecklistenTyp == MdeStuecklistenTypen.Fertigmeldung ||
				mdePos.StuecklistenTyp == MdeStuecklistenTypen.Rigid)
			{
				mdePos.SubPositionen.ForEach(stueck =>
				{
					var vd = GetMinVerfallsdatumFromMdeStueckliste(stueck);
					if (vd.IsValidDate())
					{
						if (verfallsdatum.IsValidDate())
						{
							if (vd < verfallsdatum) verfallsdatum = vd;
						}
						else verfallsdatum = Renlarex.Core.Tools.ConversionHelper.ToDateTime(vd);
					}
				});

				return verfallsdatum;
			}
			else if (mdePos.StuecklistenTyp == MdeStuecklistenTypen.Keine)
			{
				mdePos.Referenzen.ForEach(r =>
				{
					r.Chargen.ForEach(c =>
					{
						DateTime? verfallsdatumCharge = null;
						if (!string.IsNullOrEmpty(c.Charge))
						{
							verfallsdatumCharge = ChargeData.Get(_man.MainDevice.RealConnection(), _man.Id, c.Parent.Parent.Artikelnummer, c.Parent.Parent.AuspraegungID, c.Charge, _man.MainDevice.RealTransaction())?.Verfallsdatum;
						}
						else if (c.Verfallsdatum.IsValidDate())
						{
							verfallsdatumCharge = Renlarex.Core.Tools.ConversionHelper.ToDateTime(c.Verfallsdatum);
						}

						if (verfallsdatumCharge.IsValidDate())
						{
							if (verfallsdatum.IsValidDate())
							{
								if (verfallsdatumCharge < verfallsdatum) verfallsdatum = verfallsdatumCharge;
							}
							else verfallsdatum = Renlarex.Core.Tools.ConversionHelper.ToDateTime(verfallsdatumCharge);
						}
					});
				});

				return verfallsdatum;
			}

			return null; //bei MdeStuecklistenTyp.Rml immer null.
		}

		#endregion

		#region Speichern

		/// <summary>
		/// Saves each order and throws on the first failure with its error summary. UpdateIds then
		/// runs over all positions, including nested ones, once every handle exists.
		/// </summary>
		private void SaveFa()
		{
			_faBelege.ForEach(fa =>
			{
				if (!fa.Save()) throw new OfficeLineException(fa.Errors.GetDescriptionSummary());
			});

			foreach (var pos in _mdeBuilder.VorbereiteterBeleg.PositionenFlattern())
			{
				UpdateIds(pos);
			}
		}

		/// <summary>
		/// Executes each GesamtFm in turn; only type-6 reports with errors abort, carrying the
		/// first such report's error summary.
		/// </summary>
		private void SaveRueckmeldungen()
		{
			foreach (var gesamtFm in _gesamtfertigmeldungen.Values)
			{
				gesamtFm.Execute();

				Rueckmeldung rm = gesamtFm.Rueckmeldungen.Find(r => r.RueckmeldungTyp == 6 && r.Errors.Count > 0);
				if (rm != null) throw new OfficeLineException(rm.Errors.GetDescriptionSummary());
			}
		}

		/// <summary>
		/// Inserts pallet PPS data only for reports marked -1 by PrepareMa or PrepareFm.
		/// </summary>
		private void SaveRueckmeldungenPaletten()
		{
			foreach (var gesamtFm in _gesamtfertigmeldungen.Values)
			{
				foreach (var rm in gesamtFm.Rueckmeldungen.Where(r => r.GarritixProperties.ExistParameter("belnetorRVBIgnoreGARRITIX")))
				{
					//Die PalBewegung wurde in Schichtmaterialdaten im Standort schon gescannt. Nicht ein zweites mal erzeugen, sprich nicht doppelt erfassen.
					if (rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] == -1) belnetor.Sage100.Wawi.RENROZO.Paletten.PalettenDataPps.Insert(_man, rm);
				}
			}
		}

		/// <summary>
		/// Each order is prepared for ending with the batch id of the first GesamtFm in the
		/// dictionary (0 when there is none), so every order gets the same batch id.
		/// </summary>
		private void EndFa()
		{
			var ppsManager = new OnlinePpsManager(_man);

			//Abschließenden FM ausführen
			_faBelege.ForEach(fa =>
			{
				int gfBatchId = _gesamtfertigmeldungen.Values.FirstOrDefault()?.BatchId ?? 0;
				ppsManager.GesamtFmBatchId = gfBatchId;
				ppsManager.PrepareFaBeenden(fa.BelegHandle, _mitGesamtFmBeiFaBeenden, _mitUnterbaugruppenBeiFaBeenden);
			});

			// A failure while ending the orders becomes a warning after execution instead of an
			// exception, so the bookings made before it are not aborted.
			try
			{
				ppsManager.FasBeenden();
			}
			catch (Exception e)
			{
				_mdeBuilder.AfterExecuteWarnings.Add(e.Message);
			}
		}

		#endregion

	}
}
