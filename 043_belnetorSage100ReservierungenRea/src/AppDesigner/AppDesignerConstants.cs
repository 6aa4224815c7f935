/*
 * Defines the string keys used in this document for reservation entry, grouped in nested structs:
 * ContextMenus holds action names for each entry screen, and Datenstrukturen holds names of values
 * and fields. ErfassungsHelperPps uses the FaBelegPosition keys to write and read values on a
 * production order position's GARRITIXProperties. It stores sums, display texts and the
 * Chargenpflicht value there, and reads back the dirty flag. Every member is a const, so its value
 * is compiled into each caller, and changing a value means rebuilding every assembly that uses it.
 * Several keys have the same string under different structs, so they point to the same slot, while
 * a few similar-looking keys differ in spelling or case.
 */
namespace belnetor.Sage100.Reservierungen.RealTimeData.AppDesigner
{
	/// <summary>
	/// The class holds no state. Each value is reached through its full path, such as
	/// AppDesignerConstants.Datenstrukturen.FaBelegPosition.PosInfo, and the nested structs serve
	/// only as naming groups.
	/// </summary>
	public static class AppDesignerConstants
	{
		#region CONTEXTMENUS

		/// <summary>
		/// Strings repeat across screens: "abaReservierungenDummyRoundTrip" is under both
		/// FaBelegErfassungPositionen and VkBelegPositionenErfassung, and
		/// "abaReservierungenAfterBelegVerwerfen" is under FaBelegErfassungPositionen and
		/// VkBelegErfassung. Each const is separate, so editing one makes it differ from its twin.
		/// </summary>
		public struct ContextMenus
		{
			public struct Mandanteneinstellungen
			{
				/// <summary>
				/// The member name and its value differ; callers get "SecurityLicenseEdit".
				/// </summary>
				public const string Lizensierung = "SecurityLicenseEdit";
			}

			/// <summary>
			/// PrepareBeforeErfassung, PrepareAfterErfassung and DummyRoundTrip have the same
			/// strings as the members of the same names in VkBelegPositionenErfassung. Only the
			/// license check differs, with LizenzpruefungPps here and LizenzpruefungVerkauf there.
			/// </summary>
			public struct FaBelegErfassungPositionen
			{
				public const string AbaReservierungenDummyRoundTrip = "abaReservierungenDummyRoundTrip";
				public const string LizenzpruefungPps = "abaReservierungenLizenzpruefungPps";
				public const string AbaReservierungenFertigungsbelegProxyAfterLoad =
					"abaReservierungenFertigungsbelegProxyAfterLoad";
				public const string AbaReservierungenPrepareBeforeErfassung = "abaReservierungenPrepareBeforeErfassung";
				public const string AbaReservierungenPrepareAfterErfassung = "abaReservierungenPrepareAfterErfassung";
				public const string AbaReservierungenAfterBelegVerwerfen = "abaReservierungenAfterBelegVerwerfen";
			}

			public struct VkBelegErfassung
			{
				public const string AbaReservierungenAfterBelegVerwerfen = "abaReservierungenAfterBelegVerwerfen";
			}

			public struct ReservierungErfassung
			{
				public const string AbaReservierungenVerursacherAktualisieren = "abaReservierungenVerursacherAktualisieren";
			}

			public struct ReservierungErfassungLagerplaetze
			{
				public const string AbaReservierungenPrepareLagerplaetze = "abaReservierungenPrepareLagerplaetze";
			}

			public struct ReservierungErfassungStueckliste
			{
				public const string AbaReservierungenPrepareStueckliste = "abaReservierungenPrepareStueckliste";
			}

			public struct ReservierungErfassungStuecklistenElement
			{
				public const string AbaReservierungenStuecklistenElement = "abaReservierungenStuecklistenElement";
				public const string AbaReservierungenStuecklistePrepareInfoAbf = "abaReservierungenStuecklistePrepareInfoAbf";
				public const string AbaReservierungenStuecklisteCopyInfoAbf = "abaReservierungenStuecklisteCopyInfoAbf";
			}

			public struct VkBelegPositionenErfassung
			{
				public const string AbaReservierungenDummyRoundTrip = "abaReservierungenDummyRoundTrip";
				public const string LizenzpruefungVerkauf = "abaReservierungenLizenzpruefungVerkauf";
				public const string AbaReservierungenPrepareBeforeErfassung = "abaReservierungenPrepareBeforeErfassung";
				/// <summary>
				/// The Stueckliste variants are separate strings from the plain
				/// PrepareBeforeErfassung and PrepareAfterErfassung names, so a parts-list line
				/// gets its own action names.
				/// </summary>
				public const string AbaReservierungenPrepareBeforeErfassungStueckliste = "abaReservierungenPrepareBeforeErfassungStueckliste";
				public const string AbaReservierungenPrepareAfterErfassung = "abaReservierungenPrepareAfterErfassung";
				public const string AbaReservierungenPrepareAfterErfassungStueckliste = "abaReservierungenPrepareAfterErfassungStueckliste";
				public const string AbaReservierungenPrepareStuecklistenAuswahl = "abaReservierungenPrepareStuecklistenAuswahl";
				public const string AbaReservierungenReservierungInfoCalculate = "abaReservierungenReservierungInfoCalculate";
			}
		}

		#endregion

		#region DATENSTRUKTUREN

		public struct Datenstrukturen
		{
			/// <summary>
			/// This key and the position keys in FaBelegPosition and VkBelegPositionUndStueckliste
			/// all resolve to "abaReservierungErfassungsKey". VkBeleg.ReservierungenErfassungsKey
			/// uses the different string "belnetorReservierungenErfassungsKey".
			/// </summary>
			public struct FaBeleg
			{
				public const string ReservierungenFaErfassungsKey = "abaReservierungErfassungsKey";
				public const string BelnetorIstReservierung = "BelnetorIstReservierung";
			}

			/// <summary>
			/// PreparePpsPosition writes SumMengeReserviert and MengeVorPosOffen into
			/// DecimalValues, BelegInfo, PosInfo and HinweisMengeReserviert into StringValues, and
			/// Chargenpflicht into IntegerValues. Readers must use the same typed map for each key.
			/// </summary>
			public struct FaBelegPosition
			{
				public const string ReservierungenFaPosErfassungsKey = "abaReservierungErfassungsKey";
				/// <summary>
				/// Built as "Fertigungsauftrag " plus the document's internal handle. When
				/// GetVerursacherVerkaufKontoFaBeleg finds a sales account, " number - matchcode"
				/// is appended.
				/// </summary>
				public const string BelegInfo = "abaReservierungBelegInfo";
				public const string PosInfo = "abaReservierungPosInfo";
				/// <summary>
				/// Text of the form "Menge ausgewählt: 5 / benötigt: 10 / offen: 5 / offen Fa-Pos:
				/// 6". Each number uses MengeNks decimals in the current UI culture.
				/// </summary>
				public const string HinweisMengeReserviert = "abaReservierungHinweisMengeReserviert";
				public const string CheckKundenAnalysen = "abaReservierungCheckKundenAnalysen";
				public const string ShowReservierungenVorhanden = "abaReservierungShowReservierungenVorhanden";
				public const string Sortierung = "abaReservierungSortierung";
				public const string SaveAndSkipUserConfig = "abaReservierungSaveAndSkipUserConfig";
				/// <summary>
				/// Holds the article's Chargenpflicht, read with GetValueOrDefault and converted to
				/// an integer, so an article without a value yields the type's default.
				/// </summary>
				public const string Chargenpflicht = "abaReservierungChargenpflicht";
				/// <summary>
				/// Sum of Reserve over the position's reservation infos. For example, reserves of 3
				/// and 2 give 5, and with Fertigungsmenge 10 the hint shows offen 5.
				/// </summary>
				public const string SumMengeReserviert = "abaReservierungSumMengeReserviert";
				/// <summary>
				/// Fertigungsmenge minus IstMenge; for example, 10 − 4 stores 6.
				/// </summary>
				public const string MengeVorPosOffen = "abaReservierungMengeVorPosOffen";
				/// <summary>
				/// The value is "abaReservierungDirty" despite the member name.
				/// ExecuteReservierungenFaBelegPosition reads it from IntegerValues and returns at
				/// once when it is 0, so nothing is saved unless the entry sets it to a non-zero
				/// value.
				/// </summary>
				public const string BelnetorReservierungDirty = "abaReservierungDirty";
				public const string BelnetorCancelAfterUpdate = "abaReservierungCancelAfterUpdate";
				public const string Erfassungsart = "abaReservierungErfassungsart";

				public const string ReservierungenPos = "BelnetorReservierungen";
				public const string ReservierungenPosLoad = "BelnetorReservierungenLoad";
				public const string ReservierungenPosInfo = "BelnetorReservierungenInfo";
			}

			/// <summary>
			/// Every value in FaBelegPosition also appears here with the same string. The extra
			/// members, marked by Stueck or Stueckliste, carry parts-list element data for sales
			/// positions.
			/// </summary>
			public struct VkBelegPositionUndStueckliste
			{
				public const string BelnetorCancelAfterUpdate = "abaReservierungCancelAfterUpdate";
				public const string ReservierungenPosErfassungsKey = "abaReservierungErfassungsKey";
				public const string ReservierungenPos = "BelnetorReservierungen";
				public const string ReservierungenPosLoad = "BelnetorReservierungenLoad";
				public const string ReservierungenPosInfo = "BelnetorReservierungenInfo";
				public const string ReservierungenPosInfoStueck = "BelnetorReservierungenInfoStueck";
				public const string BelegInfo = "abaReservierungBelegInfo";
				public const string PosInfo = "abaReservierungPosInfo";
				public const string PosStueckInfo = "abaReservierungPosStueckInfo";
				public const string HinweisMengeReserviert = "abaReservierungHinweisMengeReserviert";
				public const string HinweisStueckliste = "abaReservierungHinweisStueckliste";
				public const string CheckKundenAnalysen = "abaReservierungCheckKundenAnalysen";
				public const string ShowReservierungenVorhanden = "abaReservierungShowReservierungenVorhanden";
				public const string Sortierung = "abaReservierungSortierung";
				public const string SaveAndSkipUserConfig = "abaReservierungSaveAndSkipUserConfig";
				public const string Chargenpflicht = "abaReservierungChargenpflicht";
				public const string SumMengeReserviert = "abaReservierungSumMengeReserviert";
				public const string MengeVorPosOffen = "abaReservierungMengeVorPosOffen";
				public const string StuecklisteElement = "abaReservierungStuecklisteElement";
				public const string StuecklisteElementeAnzahl = "abaReservierungStuecklisteElementeAnzahl";
				public const string StuecklisteElementeNummer = "abaReservierungStuecklisteElementeNummer";
				public const string StuecklisteElementMenge = "abaReservierungStuecklisteElementMenge";
				public const string PosStuecklisteAufgeloest = "abaReservierungPosStuecklisteAufgeloest";
				public const string StuecklisteAbbrechen = "abaReservierungStuecklisteAbbrechen";
				public const string BelnetorReservierungDirty = "abaReservierungDirty";
				public const string Erfassungsart = "abaReservierungErfassungsart";
			}

			/// <summary>
			/// Unlike the position structs, the erfassungs key here is
			/// "belnetorReservierungenErfassungsKey", and ReservierungenErfassungsParameter starts
			/// with a capital B.
			/// </summary>
			public struct VkBeleg
			{
				public const string ReservierungenErfassungsKey = "belnetorReservierungenErfassungsKey";

				public const string ReservierungenErfassungsParameter = "BelnetorReservierungenErfassungsParameter";

				public const string BelnetorIstReservierung = "BelnetorIstReservierung";
			}

			/// <summary>
			/// Each value equals its member name, giving one field name per stored reservation
			/// column.
			/// </summary>
			public struct Reservierungen
			{
				public const string ReservierungsID = "ReservierungsID";
				public const string Mandant = "Mandant";
				public const string Type = "Type";
				public const string BelId = "BelId";
				public const string BelPosId = "BelPosId";
				public const string BelPosStId = "BelPosStId";
				public const string PlatzID = "PlatzID";
				public const string VorPosId = "VorPosId";
				public const string Artikelnummer = "Artikelnummer";
				public const string AuspraegungId = "AuspraegungId";
				public const string MengeLager = "MengeLager";
				public const string MengeBasis = "MengeBasis";
				public const string ReservierungWirkung = "ReservierungWirkung";
				public const string Ablaufdatum = "Ablaufdatum";
				public const string Charge = "Charge";
				public const string Versandeinheit = "Versandeinheit";
				public const string Belegjahr = "Belegjahr";
				public const string StId = "StId";
				public const string IstGeloescht = "IstGeloescht";
				public const string IstTemporaer = "IstTemporaer";
				public const string ErfassungsKey = "ErfassungsKey";
				public const string MdeBelId = "MdeBelId";
				public const string MdeBelPosId = "MdeBelPosId";
				public const string ErstelltDatum = "ErstelltDatum";
				public const string StatusDatum = "StatusDatum";
				public const string StatusBenutzer = "StatusBenutzer";
				public const string Liefertermin = "Liefertermin";
				public const string UserDefinedFields = "UserDefinedFields";
			}

			/// <summary>
			/// Values equal their member names except BelnetorReservierungDirty, which carries
			/// "abaReservierungDirty". ReservierungsId here differs in case from
			/// Reservierungen.ReservierungsID, so the two don't match under case-sensitive
			/// comparison.
			/// </summary>
			public struct ReservierungenInfo
			{
				public const string ReservierungsId = "ReservierungsId";
				public const string PosType = "PosType";
				public const string Artikelnummer = "Artikelnummer";
				public const string AuspraegungId = "AuspraegungId";
				public const string Charge = "Charge";
				public const string ChargeStatus = "ChargeStatus";
				public const string Verfallsdatum = "Verfallsdatum";
				public const string Bestand = "Bestand";
				public const string ReservableBestand = "ReservableBestand";
				public const string Reserved = "Reserved";
				public const string ReservationUsed = "ReservationUsed";
				public const string VorPosReserved = "VorPosReserved";
				public const string VorPosReservationUsed = "VorPosReservationUsed";
				public const string VorPosMengeOffen = "VorPosMengeOffen";
				public const string Reserve = "Reserve";
				public const string Expires = "Expires";
				public const string PlatzID = "PlatzID";
				public const string LagerMengeneinheit = "LagerMengeneinheit";
				public const string LagerplaetzeBezeichnung = "LagerplaetzeBezeichnung";
				public const string ChargeProduced = "ChargeProduced";
				public const string Color = "Color";
				public const string ColorNumber = "ColorNumber";
				public const string SollEndTermin = "SollEndTermin";
				public const string ErfassungsKey = "ErfassungsKey";
				public const string IstTemporaer = "IstTemporaer";
				public const string BestandNichtFreigegeben = "BestandNichtFreigegeben";
				public const string MengeNks = "MengeNks";
				public const string Kurzbezeichnung = "Kurzbezeichnung";
				public const string LagerplaetzeIds = "LagerplaetzeIds";
				public const string Versandeinheiten = "Versandeinheiten";
				public const string Lagerplaetze = "Lagerplaetze";
				public const string UserDefinedFields = "UserDefinedFields";
				public const string BelnetorReservierungDirty = "abaReservierungDirty";
				public const string Verursacher = "Verursacher";
				public const string AnzahlVerursacher = "AnzahlVerursacher";
				public const string Versandeinheit = "Versandeinheit";
				public const string Belegjahr = "Belegjahr";
				public const string StId = "StId";
				public const string MdeBelId = "MdeBelId";
				public const string MdeBelPosId = "MdeBelPosId";
			}

			/// <summary>
			/// BelID, BelPosID, BelPosStID and VorPosID are spelled with a capital D, unlike BelId,
			/// BelPosId, BelPosStId and VorPosId in Reservierungen, so these names can't be swapped
			/// where keys compare by case.
			/// </summary>
			public struct ReservierungInfoVerursacher
			{
				public const string ReservierungsID = "ReservierungsID";
				public const string Type = "Type";
				public const string BelID = "BelID";
				public const string BelPosID = "BelPosID";
				public const string BelPosStID = "BelPosStID";
				public const string VorPosID = "VorPosID";
				public const string MengeBasis = "MengeBasis";
				public const string MengeBasisNks = "MengeBasisNks";
				public const string MengeLager = "MengeLager";
				public const string MengeLagerNks = "MengeLagerNks";
				public const string ErstelltDatum = "ErstelltDatum";
				public const string Ablaufdatum = "Ablaufdatum";
				public const string StatusBenutzer = "StatusBenutzer";
				public const string StatusDatum = "StatusDatum";
				public const string Belegjahr = "Belegjahr";
				public const string Belegnummer = "Belegnummer";
				public const string Kunde = "Kunde";
				public const string KundeMatchcode = "KundeMatchcode";
				public const string Position = "Position";
				public const string Belegart = "Belegart";
				public const string Basismengeneinheit = "Basismengeneinheit";
				public const string Lagermengeneinheit = "Lagermengeneinheit";
			}

			/// <summary>
			/// Field names for one storage-place entry, pairing handles with quantities such as
			/// Bestand, Menge and MengeBasis and with the storage unit.
			/// </summary>
			public struct ReservierungInfoLagerplaetze
			{
				public const string PlatzHandle = "PlatzHandle";
				public const string Kurzbezeichnung = "Kurzbezeichnung";
				public const string RueckmeldungHandle = "RueckmeldungHandle";
				public const string PicklistenPositionsHandle = "PicklistenPositionsHandle";
				public const string BestandsHandle = "BestandsHandle";
				public const string Bestand = "Bestand";
				public const string BestandBuchen = "BestandBuchen";
				public const string LagerbuchungHandle = "LagerbuchungHandle";
				public const string LaufendeNummer = "LaufendeNummer";
				public const string Menge = "Menge";
				public const string MengeBasis = "MengeBasis";
				public const string LagerMengeneinheit = "LagerMengeneinheit";
			}

			/// <summary>
			/// This struct and ReservierungInfoVersandeinheiten each hold a single field name,
			/// PlatzID and Versandeinheit, with the same strings as the members of those names in
			/// Reservierungen.
			/// </summary>
			public struct ReservierungInfoLagerplaetzeIds
			{
				public const string PlatzID = "PlatzID";
			}

			public struct ReservierungInfoVersandeinheiten
			{
				public const string Versandeinheit = "Versandeinheit";
			}

		}

		#endregion
	}
}
