Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine

''' <summary>
''' Shared container for the enumerations, setting keys and lookups used by mobile data capture.
''' It holds only shared members and types, so there is nothing to create an instance for.
''' </summary>
Public Class MdeEnum

	Private Const _modulname As String = "MdeEnum"

#Region "FMOL-692 allgemeine abaManProps für MDE"

#Region "Properties"
	''' <summary>
	''' Each value is a company-setting key, so changing a number makes the member point at a
	''' different stored setting. The values are not in numeric order (425 and 426 come after
	''' 430), and new members need a number not already used here.
	''' </summary>
	Public Enum abaManPropMDE As Integer
		MAN_PROP_MDE_USE_EANNUMMER = 250200401
		MAN_PROP_MDE_ANZEIGE_MATCHCODE_ONLY = 250200402
		MAN_PROP_MDE_KUNDE_VKPREIS = 250200403
		MAN_PROP_MDE_PFAD = 250200404

		MAN_PROP_MDE_QUELLBELEGARTEN_VK = 250200411
		MAN_PROP_MDE_ZIELLBELEGART_VK = 250200412
		MAN_PROP_MDE_BELEGART_VK = 250200413

		MAN_PROP_MDE_QUELLBELEGARTEN_EK = 250200414
		MAN_PROP_MDE_ZIELLBELEGART_EK = 250200415
		MAN_PROP_MDE_BELEGART_EK = 250200416

		MAN_PROP_MDE_FREIZUGEB_BEL_VK = 250200417
		MAN_PROP_MDE_FREIZUGEB_BEL_MDE_VK = 250200418
		MAN_PROP_MDE_DATENVERTEILUNG = 250200419
		MAN_PROP_MDE_VKPREIS_EXPORT = 250200420
		MAN_PROP_MDE_FUELLZEICHEN = 250200421
		MAN_PROP_MDE_SOLLBELEG_BEENDEN_MELDG = 250200422

		MAN_PROP_MDE_FREIZUGEB_BEL_EK = 250200423
		MAN_PROP_MDE_FREIZUGEB_BEL_MDE_EK = 250200424

		MAN_PROP_MDE_LIEFERTERMIN_EK = 250200427
		MAN_PROP_MDE_LIEFERTERMIN_VK = 250200428

		MAN_PROP_MDE_AUTOVERARBEITEN_PROTOKOLL_INTERVAL = 250200429
		MAN_PROP_MDE_AUTOVERARBEITEN_PROTOKOLL_DRUCKER = 250200430
		MAN_PROP_MDE_AUTOFREIGABE_EK = 250200425
		MAN_PROP_MDE_AUTOFREIGABE_EK_ZWISCHENBELEG = 250200431 ' abgelöst durch FMOL-3509
		MAN_PROP_MDE_AUTOFREIGABE_EK_ZWISCHENBELEGART = 250200432
		MAN_PROP_MDE_AUTOFREIGABE_EK_MODUS = 250200437
		MAN_PROP_MDE_AUTOFREIGABE_EK_DATENHERKUNFT = 250200438
		MAN_PROP_MDE_AUTOFREIGABE_EK_INTERVALL = 250200439
		MAN_PROP_MDE_AUTOFREIGABE_EK_LIEFERZEITRAUM = 250200440
		MAN_PROP_MDE_AUTOFREIGABE_EK_DELETE_FREIGABE = 250200433

		MAN_PROP_MDE_AUTOFREIGABE_VK = 250200426
		MAN_PROP_MDE_AUTOFREIGABE_VK_ZWISCHENBELEG = 250200434 ' abgelöst durch FMOL-3509
		MAN_PROP_MDE_AUTOFREIGABE_VK_ZWISCHENBELEGART = 250200435
		MAN_PROP_MDE_AUTOFREIGABE_VK_MODUS = 250200441
		MAN_PROP_MDE_AUTOFREIGABE_VK_DATENHERKUNFT = 250200442
		MAN_PROP_MDE_AUTOFREIGABE_VK_INTERVALL = 250200443
		MAN_PROP_MDE_AUTOFREIGABE_VK_LIEFERZEITRAUM = 250200444
		MAN_PROP_MDE_AUTOFREIGABE_VK_DELETE_FREIGABE = 250200436

		MAN_PROP_MDE_SAMMELLIEFERANT_EK = 250200445
		MAN_PROP_MDE_SAMMELKUNDE_VK = 250200446

		'FMOL-1807
		MAN_PROP_MDE_BELEGJAHRE = 250200447
		MAN_PROP_MDE_FEHLERHAFTE_LAGERBEWEGUNGEN_ZULAESSIG = 250200448
		MAN_PROP_MDE_BEENDETEN_SOLLBELEG_BEHANDELN = 250200449
		MAN_PROP_MDE_EINZELPREIS_AKTUALISIEREN_EK = 250200450
		MAN_PROP_MDE_EINZELPREIS_AKTUALISIEREN_VK = 250200451

		'FMOL-1917
		MAN_PROP_MDE_FREIGABE_VK_MIT_LAGERBESTAND = 250200452
		MAN_PROP_MDE_NULL_POSITIONEN_LOESCHEN_EK = 250200453
		MAN_PROP_MDE_NULL_POSITIONEN_LOESCHEN_VK = 250200454
		MAN_PROP_MDE_BEARBEITER_EK = 250200455
		MAN_PROP_MDE_BEARBEITER_VK = 250200456

		'FMOL-2647
		MAN_PROP_MDE_AUTOFREIGABE_MODE_EK = 250200457
		MAN_PROP_MDE_AUTOFREIGABE_MODE_VK = 250200458
		MAN_PROP_MDE_ZUSCHLAEGE_PRO_VORGANG_VK = 250200459
		MAN_PROP_MDE_FREIGABE_STUECKLISTEN_AUFLOESEN = 250200460
		MAN_PROP_MDE_AUTOFREIGABE_PPS = 250200461
		MAN_PROP_MDE_AUTOFREIGABE_PPS_ZIELBELEGART_MDE = 250200463
		MAN_PROP_MDE_AUTOVERARBEITUNG_PROTOKOLL_DEAKTIVIEREN = 250200465

		'FMOL-2815
		MAN_PROP_MDE_UEBERLIEFERUNG_VK = 250200469
		MAN_PROP_MDE_UEBERLIEFERUNG_VK_PROZENT = 250200470

		'FMOL-3229
		MAN_PROP_MDE_DRUCK_PACKLISTE_MDE_BELEGART = 250200471
		MAN_PROP_MDE_DRUCK_PACKLISTE_DRUCKER = 250200472
		MAN_PROP_MDE_DRUCK_PACKLISTE_VORSCHAU = 250200473
		MAN_PROP_MDE_DRUCK_PACKLISTE_ANZAHL = 250200474

		'FMOL-3238
		MAN_PROP_MDE_ONLINE_PRODKTION_MODUS_FA_BEENDEN = 250200475 'FMOL-3738

		'FMOL-3707
		MAN_PROP_MDE_FREIZUGEB_BEL_VERSAND_VK = 250200476
		MAN_PROP_MDE_FREIZUGEB_BEL_MDE_VERSAND_VK = 250200477
		MAN_PROP_MDE_STANDARDARTIKEL_VERSAND_VK = 250200478

		'FMOL-3861
		MAN_PROP_MDE_AUTOFREIGABE_PPS_VERWENDUNG_FREIGABEMENGE = 250200479

		'FMOL-3971
		MAN_PROP_MDE_SORTIERUNG_MDE_BELEG_DRUCK = 250200480

		'FMOL-4438
		MAN_PROP_MDE_SCAN_MODUS_ZEITERFASSUNG_AG_AP = 250200481

		'FMOL-4857
		MAN_PROP_MDE_FREIGABE_PPS_AUTO_UPDATE_AFTER_SAVE = 250200482
		MAN_PROP_MDE_AUTOFREIGABE_MODE_VERSAND_VK = 250200483

		'FMOL-5678
		MAN_PROP_MDE_FREIGABE_EK_DRUCKER = 250200484
		MAN_PROP_MDE_FREIGABE_VK_DRUCKER = 250200485
		MAN_PROP_MDE_FREIGABE_EK_AUTODRUCK = 250200486
		MAN_PROP_MDE_FREIGABE_VK_AUTODRUCK = 250200487
		MAN_PROP_MDE_GERAET_MANDANT_FARBE = 250200488
		MAN_PROP_MDE_GERAET_MANDANT_NAME_KURZ = 250200489

		'FMOL-5923
		MAN_PROP_MDE_FREIGABE_ARTIKELBEZEICHNUNG = 250200490

		'FMOL-5969
		MAN_PROP_MDE_FREIGABE_EK_DRUCKER_VORSCHAU = 250200491
		MAN_PROP_MDE_FREIGABE_VK_DRUCKER_VORSCHAU = 250200492

		'FMOL-5849
		MAN_PROP_MDE_AUTOFREIGABE_PPS_FF_ZIELBELEGART_MDE = 250200493

		'FMOL-6188
		MAN_PROP_MDE_FREIGABE_LOESCHEN_OHNE_NACHRFRAGE_EK = 250200494
		MAN_PROP_MDE_FREIGABE_LOESCHEN_OHNE_NACHRFRAGE_VK = 250200495
	End Enum
#End Region

#Region "Enums/Structs"
	''' <summary> Enum zur Auswahl der Verteilung (iProp) </summary>
	Public Enum MDE_DATENVERTEILUNG
		''' <summary>
		''' Without explicit values these members are 0, 1 and 2 in order. Reordering or
		''' inserting a member changes what an already stored number means.
		''' </summary>
		MDE_REPLIKATION_ONLY
		MDE_REPLIKATION_DATEIIMEXPORT
		MDE_DATEIIMEXPORT_ONLY
	End Enum


	''' <remarks>FMOL-1917</remarks>
	Public Enum MDE_BEARBEITER_MODES
		''' <summary>
		''' Implicitly 0 for Beleg and 1 for Geraet, the same numbers that
		''' MDE_LIEFERTERMIN_MODES states explicitly.
		''' </summary>
		MDE_BEARBEITER_MODE_BELEG
		MDE_BEARBEITER_MODE_GERAET
	End Enum

	''' <remarks>FMOL-2469</remarks>
	Public Enum MDE_LIEFERTERMIN_MODES
		MDE_LIEFERTERMIN_MODE_BELEG = 0
		MDE_LIEFERTERMIN_MODE_GERAET = 1
	End Enum
#End Region


#End Region

#Region "FMOL-2469 allgemeine abaManProps für Auskunft"

#Region "Enum"
	''' <remarks>FMOL-2469</remarks>
	Public Enum MDE_BELEGAUSKUNFT_MODES
		''' <summary>Es werden alle Belegarten einbezogen.</summary>
		MDE_BELEGAUSKUNFT_MODE_ALLE_BELEGE
		''' <summary>Es werden nur the Bestände angezeigt, die nach der Inventur sind. (Lagerbestand >= Inventurbestand)</summary>
		MDE_BELEGAUSKUNFT_MODE_INV_BELEGE
		''' <summary>Es werden nur die Einkaufs-Belege angezeigt.</summary>
		MDE_BELEGAUSKUNFT_MODE_EINZELBELEGE_EK
		''' <summary>Es werden nur die Verkaufs-Belege angezeigt.</summary>
		MDE_BELEGAUSKUNFT_MODE_EINZELBELEGE_VK
	End Enum
#End Region

#End Region

#Region "FMOL-3797 allgemeine abaManProps für Belegfreigabe"

#Region "Enum"

	''' <remarks>FMOL-3797</remarks>
	Public Enum MDE_BELEGFREIGABE_POS_MODES
		''' <summary>Alle Positionen in Belegia einfügen.</summary>
		MDE_BELEGFREIGABE_POS_MODE_ALL
		''' <summary>Nur Positionen in Belegia einfügen, die in der Positionsliste angezeigt werden.</summary>
		MDE_BELEGFREIGABE_POS_MODE_LISTBOX_ONLY
	End Enum

	''' <remarks>FMOL-3797</remarks>
	Public Enum MDE_BELEGFREIGABE_AUTO_IMPORT_MODES
		''' <summary>Keine Belegspeicherung vor der Freigabe.</summary>
		MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_OFF
		''' <summary>Belegspeicherung vor der Freigabe (Änderungen aus abf zurückübertragen).</summary>
		MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_ABF_BELEG_SPEICHERN
		''' <summary>Es wird für alle möglichen Lieferanten/Kunden ein Beleg abgerufen, Belege FMOL-3509 automatisch freigegeben. (Langsames löschen der FMOL-3509-Belege.)</summary>
		MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE
	End Enum

	''' <remarks>FMOL-3797</remarks>
	Public Enum MDE_BELEGFREIGABE_DELETE_BELEGE
		''' <summary>Schnelles Löschen aller Belege.</summary>
		MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE = 0
		''' <summary>Der gesamte Beleg wird aufgrund der ungültigen Positionen freigegeben, danach wird der freigegebene Beleg mit der Schnelllöschung gelöscht.
		''' Löschen nur langsam über Schnittstelle. Am Ende werden die freigegebenen Belege gelöscht.Dieser Weg soll nur für Neutralgeräte(siehe Abschnitt "Belegfreigabe")</summary>
		MDE_BELEGFREIGABE_DELETE_BELEGE_NUR_AUTOFREIGABE = 1
		MDE_BELEGFREIGABE_DELETE_BELEGE_ALLE_BELEGE = 2
	End Enum
#End Region

#End Region

#Region "FMOL-3797 allgemeine abaManProps für Belegfreigabe PPS"

#Region "Enum"

	''' <summary>Wird im KD_ABA_MDE-Datensatz in 0452 (Bereich Vatertext/Barcode für Mitarbeiter) in der Punktkonfiguration festgelegt. </summary>
	''' <remarks>FMOL-4853</remarks>
	Public Enum MDE_BELEGFREIGABE_PPS_MODES
		''' <summary>
		''' Zero means no PPS release. The higher values are separate modes, not flags, so they
		''' must not be combined with Or.
		''' </summary>
		MDE_BELEGFREIGABE_PPS_MODE_OHNE = 0

		''' <summary>Belegfreigabe PPS  also Auftragsbeleg freigeben.</summary>
		MDE_BELEGFREIGABE_PPS_MODE_PPS = 1

		''' <summary>Belegfreigabe PPS zum Komissionsbeleg also für Kunde Fertigungsbeleg freigeben.</summary>
		MDE_BELEGFREIGABE_PPS_MODE_PPS_TO_KOMM = 2 'vormals MDE_BELEGFREIGABE_PPS_MODE_PPS

		''' <summary>Belegfreigabe PPS zum Verladebeleg VK (Ausgangsrechnung).</summary>
		MDE_BELEGFREIGABE_PPS_MODE_PPS_VERLADUNG_VK = 3 'vormals fehlend

		''' <summary>Paletten Ein- und Auslagern (Umdisponieren).</summary>
		MDE_BELEGFREIGABE_PPS_MODE_PPS_TO_LAGER = 4

		''' <summary>Paletten Ein- und Auslagern (Umdisponieren) und MDE_Beleg Generieren.</summary>
		MDE_BELEGFREIGABE_PPS_MODE_PPS_ALLE = 5

		MDE_BELEGFREIGABE_PPS_MODE_PPS_TO_EINKAUF = 6
		' name of the MDE release (075): the whole production order document
		Gesamtbeleg = MDE_BELEGFREIGABE_PPS_MODE_PPS
	End Enum

	''' <summary>Steuerrung, welche Mengen freigegeben werden sollen. Diese iProp gilt für BELEGFREIGABE_PPS_MODE_PPS_TO_LAGER, BELEGFREIGABE_PPS_MODE_PPS_VERLADUNG_VK und BELEGFREIGABE_PPS_MODE_PPS_ALLE. </summary>
	''' <remarks>FMOL-3857</remarks>
	Public Enum MDE_BELEGFREIGABE_PPS_VERWENDUNG_MENGE
		''' <summary>Fertigungsmenge</summary>
		Fertigungsmenge
		''' <summary>Sollmenge</summary>
		Sollmenge
	End Enum
#End Region

#End Region

#Region "FMOL-4438 allgemeine abaManProps für Scan-Modus für Zeiterfassung von AG/AP"

	''' <summary>Soll der Scanmodus Arbeitsplatz bzw. Arbeitsgang erfolgen. </summary>
	''' <remarks>FMOL-4438</remarks>
	Public Enum MdePpsZeiterfassungScanModus
		Arbeitsplatz
		Arbeitsgang
	End Enum

#End Region

#Region "FMOL-3238 FA Freigeben Reservierung beim Scan"

	''' <remarks>FMOL-3238</remarks>
	Public Enum MdeReservierungModes

		''' <summary> Zeile im FA löschen. </summary>
		MdeReservierungLoeschen = -1

		''' <summary> Menge ohne Rückfrage erster Scan  </summary>
		MdeOhneReservierung

		''' <summary>Rückfrage wiederholter Scan, ohne SollbelegMenge merken </summary>
		MdeErneuteReservierungZulaessig

		''' <summary>
		''' The list starts at -1 and the following members count on from there.
		''' MdeOhneReservierung is 0, this member is 2, and the last member is 5. Inserting a
		''' member above shifts every later value.
		''' </summary>
		MdeErneuteReservierungNichtZulaessig

		''' <summary>gespeicherte SollbelegMenge löschen. Menge aktualisieren  </summary>
		ModeErneuteReservierungMitSollbelegMenge

		''' <summary>Zeile im FA löschen, gespeicherte SollbelegMenge löschen</summary>
		MdeReservierungLoeschenMitSollbelegMenge

		''' <summary>Menge ohne Rückfrage falls sich Menge noch in SollBelegMenge befindet, erster Scan für Teilmengen </summary>
		ModeErneuteReservierungTeilmengeMitSollbelegMenge

		'1. Scan, bei gleicher Art MDE-Beleg:  Menge addiert
		'       anderer Beleg oder anderer Artiekl: Rückantwort abfragen 
		'2. Scan: Menge berechnen und reservieren
	End Enum

	''' <remarks>FMOL-3238</remarks>
	Public Enum MdeResultTypEnum
		''' <remarks>FMOL-3238</remarks>
		VK = 1

		''' <remarks>FMOL-3238</remarks>
		EK = 2

		''' <remarks>FMOL-3238</remarks>
		PPSRueckmeldung = 3

		''' <remarks>FMOL-3238</remarks>
		LagerJob = 4

		''' <remarks>FMOL-3238</remarks>
		KommBeleg = 5

	End Enum

#End Region

#Region "FMOL-3861 aoPpsLagerplatzFestlegen"

	''' <remarks>FMOL-3861</remarks>
	Public Enum MdePpsLagerplatzFestlegenModes
		''' <summary> nicht festlegen  </summary>
		MdePpsLagerplatzFestlegenNone

		''' <summary> Standard Lagerplatz  </summary>
		MdePpsEntnahmeLagerplatzFestlegen = -1

		''' <summary> Ziel Lagerplatz  </summary>
		MdePpsZielLagerplatzFestlegen = 1

	End Enum

#End Region

#Region "FMOL-3977 Online-Produktion"

	''' <remarks>FMOL-3977</remarks>
	Public Enum MdeOnlineProduktionModus

		''' <summary> Keine Online-Produktion  </summary>
		None

		''' <summary> Materialherkunft Freigabebeleg (=Mit Verbrauch, alte Lösung)  </summary>
		MaterialHerkunftFreigabeBeleg

		''' <summary> Materialherkunft Ressourcenliste </summary>
		MaterialHerkunftRessourcenliste

		''' <summary> Materialherkunft Keine </summary>
		MaterialHerkunftKeine

	End Enum

#End Region

#Region "FMOL-5656 removeVonMDE"
	''' <summary>
	''' There is no member with value 0, so a variable of this type that is never assigned holds
	''' 0 and matches no inventory type.
	''' </summary>
	Public Enum aoMdeInventurTyp
		''' <remarks>FMOL-3575</remarks>
		MdeInventurTypPermanent = 1

		''' <remarks>FMOL-3575</remarks>
		MdeInventurTypStichtags = 2

		''' <remarks>FMOL-3615</remarks>
		MdeInventurTypStichtagsRest = 3

		''' <remarks>FMOL-3575</remarks>
		MdeInventurTypArtikel = 4
	End Enum

#End Region

#Region "FMOL-2185 Strings für PPS"

#Region "Enum"

	''' <remarks>FMOL-2185</remarks>
	Public Enum abaManPropPalettierung
		MAN_PROP_CURRENT_SCHICHTID = 250203900
		MAN_PROP_CURRENT_SCHICHTART = 250203901
		MAN_PROP_CURRENT_SCHICHTNUMMER = 250203902
		MAN_PROP_NTE_ETIKETT_NAME = 250203903
		MAN_PROP_NTE_ETIKETT_DRUCKER = 250203904
		MAN_PROP_NTE_ETIKETT_ANZAHL = 250203905
		MAN_PROP_GEWICHT_LEERPALETTE = 250203906
		MAN_PROP_PALETTE_LETZTE_SCAN_VERARBEITUNG = 250203907
		MAN_PROP_PALETTE_INTERVALL_SCAN_VERARBEITUNG = 250203908
		MAN_PROP_PALETTE_AUSWERTUNGEN_OK_WENN_GERDRUCKT_UND_GESCANNT = 250203909
		MAN_PROP_CHARGE_BEI_ERZEUGUNG_SOFORT_FREIGEBEN = 250203910
		MAN_PROP_PALETTE_LOESCHVERZOEGERUNG_SCANNER = 250203911

		''' <remarks>FMOL-3353</remarks>
		MAN_PROP_BETRIEBSNUMMER = 250203920
		MAN_PROP_VARRIANTE_PRODUKTION = 250203919
		''' <remarks>FMOL-3983</remarks>
		MAN_PROP_HERSTELLER_BEZ = 250203921

		''' <remarks>FMOL-4004</remarks>
		MAN_PROP_LAGERBEWEG_ART_SCAN_PAL = 250203922

		''' <remarks>FMOL-3949</remarks>
		MAN_PROP_ETIKETT_MISCHPAL_DRUCKER = 250203925
		MAN_PROP_ETIKETT_MISCHPAL_BERICHT = 250203926
		MAN_PROP_ETIKETT_MISCHPAL_ANZAHL = 250203927
		MAN_PROP_ETIKETT_MISCHPAL_VORSCHAU = 250203928
		MAN_PROP_ETIKETT_MISCHPAL_ARBEITSPLATZ = 250203930
		MAN_PROP_PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN = 250203929

		'FMOL-7922
		MAN_PROP_RFID_ETIKETT_MISCHPAL_DRUCKER = 250203947
		MAN_PROP_RFID_ETIKETT_MISCHPAL_BERICHT = 250203948

	End Enum

#End Region

#End Region

#Region "FMOL-2797, FMOL-3392, FMOL-3706"

	''' <remarks>FMOL-2797</remarks>
	Public Enum MDE_SAVE_MODE
		MDE_SAVE_MODE_STANDARD
		MDE_SAVE_MODE_ARCHIVE
		MDE_SAVE_MODE_HISTORY 'FMOL-3706
		' name of the document import (121)
		NORMAL = MDE_SAVE_MODE_STANDARD
		' names of the MDE pallets (016)
		SM_OFFICE = MDE_SAVE_MODE_STANDARD
		Header_and_Positions = MDE_SAVE_MODE_STANDARD
	End Enum

#End Region

#Region "FMOL-8078"

	''' <remarks>FMOL-8078</remarks>
	Public Enum MDE_ZUSCHLAG_MODE
		MDE_ZUSCHLAG_MODE_STANDARD
		MDE_ZUSCHLAG_MODE_VORGANG
		MDE_ZUSCHLAG_MODE_VORGANG_MIT_OBLIG
		MDE_ZUSCHLAG_QUELLBELEG_IMMER
		MDE_ZUSCHLAG_QUELLBELEG_EINMAL_PRO_VORGANG
	End Enum

#End Region

#Region "FMOL-8179"
	''' <remarks>FMOL-8179</remarks>
	Public Enum MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODES
		MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODE_AUF_GERAET
		MDE_FREIGABE_STUECKLISTEN_AUFLOESEN_MODE_BEI_FREIGABE
	End Enum

#End Region

#Region "FMOL-1917, FMOL-7984"
	Public Enum MDE_BELEG_STATUS
		MDE_BELEG_STATUS_OK
		MDE_BELEG_STATUS_FEHLER
		MDE_BELEG_STATUS_FEHLER_AUTOVERARBEITEN
	End Enum

	Public Enum MDE_BELEG_SCAN_MODE 'FMOL-1638, FMOL-2456, FMOL-7984
		MDE_SCAN_MODE_STANDARD
		MDE_SCAN_MODE_ONLINE
		MDE_SCAN_MODE_PARKEN
	End Enum

#End Region

#Region "FMOL-7384 Strings für MDE"

#Region "Enum"

	''' <remarks>FMOL-7384</remarks>
	Public Enum MDE_VERARBEITEN_ENGINE_MESSAGE
		MDE_INVENTUR_PALETTE_BEREITS_VORHANGEN = 1
	End Enum

#End Region

#End Region

#Region "FMOL-7924"

#Region "Enumerationen"

	Public Enum aoAbfLadungstraegerVerursacher
		AbfLadungstraegerVerursacherAuto
		AbfLadungstraegerVerursacherManuellLief
		AbfLadungstraegerVerursacherManuellRueck
	End Enum

#End Region

#End Region

#Region "FMOL-6154 Konstanten"

#Region "Konstanten"

	''' <summary>
	''' Account-type prefix for suppliers, read from company setting 102. It returns an empty
	''' string unless the Presets parameter holds exactly one entry that IsNumeric accepts. For
	''' example, a single entry 7 gives "7", while two entries, no entry or a single non-numeric
	''' entry give "". Callers must treat "" as "no unique prefix". A Nothing mandant fails on
	''' the PropertyManager access.
	''' </summary>
	Public Shared ReadOnly Property MDE_KONTOART_IDENT_KREDITOR_OL(ByVal [man] As Mandant) As String
		Get
			Dim ret As String = String.Empty
			Dim presets As String = String.Empty

			' ConversionHelper.ToString turns the raw setting value into a string before
			' Expression parses it.
			presets = ConversionHelper.ToString([man].PropertyManager.GetValue(102))
			presets = Expression.GetParameter(presets, "Presets", String.Empty)

			' With more than one preset the prefix would be ambiguous, so anything other than
			' exactly one entry yields "".
			If Expression.Count(presets) = 1 Then
				ret = Expression.Parse(presets, 1)

				' IsNumeric is looser than digits only. Under the current culture it also
				' accepts values such as "1.5" or text with surrounding spaces, and that text
				' is returned as it stands.
				If Not IsNumeric(ret) Then
					ret = String.Empty
				End If

			End If

			Return ret
		End Get
	End Property

	''' <summary>
	''' Customer counterpart of the supplier lookup: setting 101, the same one-entry and numeric
	''' rule, and "" otherwise.
	''' </summary>
	Public Shared ReadOnly Property MDE_KONTOART_IDENT_DEBITOR_OL(ByVal [man] As Mandant) As String
		Get
			Dim ret As String = String.Empty
			Dim presets As String = String.Empty

			presets = ConversionHelper.ToString([man].PropertyManager.GetValue(101))
			presets = Expression.GetParameter(presets, "Presets", String.Empty)

			If Expression.Count(presets) = 1 Then
				ret = Expression.Parse(presets, 1)

				If Not IsNumeric(ret) Then
					ret = String.Empty
				End If

			End If

			Return ret
		End Get
	End Property
	''' <summary>
	''' Fixed code on the capture side, independent of the company settings that the _OL lookups
	''' read.
	''' </summary>
	Public Shared ReadOnly Property MDE_KONTOART_IDENT_KREDITOR_MDE() As String
		Get
			Return "2"
		End Get
	End Property

	''' <summary>
	''' Fixed code on the capture side, independent of the company settings that the _OL lookups
	''' read.
	''' </summary>
	Public Shared ReadOnly Property MDE_KONTOART_IDENT_DEBITOR_MDE() As String
		Get
			Return "1"
		End Get
	End Property

	''' <summary>
	''' A structure is used only to group the two constants, and there is no instance state.
	''' </summary>
	Public Structure Gruppenkennzeichen
		Public Const Lieferanten As Integer = 11
		Public Const Kunden As Integer = 12
	End Structure

#End Region

#End Region

#Region "FMOL-10803"

	Public Enum MDE_TIMESTAMP
		MDE_TIMESTAMP_START
		MDE_TIMESTAMP_END
		MDE_TIMESTAMP_PRINT_START
		MDE_TIMESTAMP_PRINT_END
		MDE_TIMESTAMP_PROTOKOLL_START
		MDE_TIMESTAMP_PROTOKOLL_END
	End Enum

	Public Enum MDE_TIMESTAMP_LOCATIONS
		MDE_TIMESTAMP_LOCATION_NONE
		MDE_TIMESTAMP_LOCATION_MEMO
		MDE_TIMESTAMP_LOCATION_FILE
	End Enum

#End Region

#Region "FMOL-10299"
	''' <summary>Verwenden oder Ignorieren der Paletten aus Paletten-in-Paletten-Tabelle als Teilpaletten. </summary>
	Public Enum MDE_MODES_PAL_IN_PAL_WIRKUNG
		''' <summary>Kennzeichen bei der Familienlösung: Die Paletten sollen aus Paletten-in-Paletten gelöscht werden, die Paletten selbst nicht (Löschvorgang);</summary>
		MDE_MODE_PAL_IN_PAL_ENTFERNEN_VATER = -1
		''' <summary>Kennzeichen bei der Familienlösung: Die Paletten selbst sollen als Kinder in Paletten-in-Paletten-Tabelle gelöscht werden (nicht als Teilpaletten bearbeitet werden). </summary>
		MDE_MODE_PAL_IN_PAL_ENTFERNEN_KINDER = -2
		''' <summary>
		''' Zero keeps pallets in pallets unresolved and the positive values are the active
		''' modes. The two negative members only select what gets removed.
		''' </summary>
		MDE_MODE_PAL_IN_PAL_NICHT_AUFLOESEN = 0
		MDE_MODE_PAL_IN_PAL_ERZEUGEN = 1
		MDE_MODE_PAL_IN_PAL_FORTSETZEN = 2
		MDE_MODE_PAL_IN_PAL_AUFLOESEN = 3
		' names of the MDE pallets (016)
		PAL_IN_PAL_PALETTEN_NEU_ERZEUGEN = MDE_MODE_PAL_IN_PAL_ERZEUGEN
		PAL_IN_PAL_PALETTE_VON_PALETTE_ENTFERNEN_VATER = MDE_MODE_PAL_IN_PAL_ENTFERNEN_VATER
		PAL_IN_PAL_PALETTE_VON_PALETTE_ENTFERNEN_KINDER = MDE_MODE_PAL_IN_PAL_ENTFERNEN_KINDER
		PAL_IN_PAL_PALETTEN_FORTSETZEN = MDE_MODE_PAL_IN_PAL_FORTSETZEN
		PAL_IN_PAL_PALETTE_ENTNEHMEN = MDE_MODE_PAL_IN_PAL_AUFLOESEN
	End Enum
#End Region

#Region "FMOL-15750 aoManPropProtokolltypen"
	Public Enum MDE_PROTOKOLL_TYPEN
		MDE_PROTOKOLL_TYP_MDE_BELEG = 250204601
		''' <summary>
		''' Implicitly one above the previous member, so this is 250204602.
		''' </summary>
		MDE_PROTOKOLL_TYP_MDE_BELEG_AUTOVERARBEITEN
	End Enum
#End Region

#Region "FMOL-15069 aoFreigabeToleranzModus"
	''' <summary>
	''' -1 defers to the higher-level mode. The implicit members after it are Keine = 0,
	''' ZugangsbuchungBeiMengenDifferenz = 1 and ReduzierungBuchungsmenge = 2.
	''' </summary>
	Public Enum MdeToleranzModus
		''' <remarks>FMOL-15069</remarks>
		UebergeordnetenModusVerwenden = -1

		''' <remarks>FMOL-15069</remarks>
		Keine

		''' <remarks>FMOL-15069</remarks>
		ZugangsbuchungBeiMengenDifferenz

		''' <remarks>FMOL-15069</remarks>
		ReduzierungBuchungsmenge
	End Enum

#End Region

#Region "FMOL-21388"

	''' <summary>
	''' The numbers are fixed codes, not positions, so they have gaps and none of them is 0.
	''' </summary>
	Public Enum MDE_IDENTCODES
		MDE_IDENTCODE_GERAETE_ID = 10
		MDE_IDENTCODE_ERFASSUNGSZAEHLER = 11
		MDE_IDENTCODE_ANMELDE_ID = 13
		MDE_IDENTCODE_ARTIKELNUMMER = 30
		MDE_IDENTCODE_MENGE = 32
		MDE_IDENTCODE_SERIENNUMMER = 34
		MDE_IDENTCODE_PREIS = 36
		MDE_IDENTCODE_CHARGE = 37
		MDE_IDENTCODE_CHARGEN_MENGE = 38
		MDE_IDENTCODE_EMPFAENGER = 39
		MDE_IDENTCODE_LAGERPLATZ = 40
		MDE_IDENTCODE_REFERENZBELID = 50
		MDE_IDENTCODE_MENGEART = 60
		MDE_IDENTCODE_EOF = 99
	End Enum

#End Region


#Region "FMOL-29296 PPS Status WG, Status Wareneingang von der UI auf die Anwendung "

	''' <remarks>FMOL-29296</remarks>
	Public Enum PPS_RUECK_TYPEN
		''' <summary>
		''' The codes have gaps: 1 to 6, then 101 and 102. A default 0 matches no member.
		''' </summary>
		PPS_RUECK_TYP_AP = 1
		PPS_RUECK_TYP_AR = 2
		PPS_RUECK_TYP_KO = 3
		PPS_RUECK_TYP_FF = 4
		PPS_RUECK_TYP_SS = 5
		PPS_RUECK_TYP_FM = 6
		PPS_RUECK_TYP_GFM = 101
		PPS_RUECK_TYP_GFM2 = 102
	End Enum
#End Region

#Region "FMOL-30955"
	''' <summary>
	''' -1 is a selector meaning all quantity types. It is not a quantity type of its own.
	''' </summary>
	Public Enum MDE_MENGEART
		MDE_MENGEART_ALL = -1
		MDE_MENGEART_BASIS = 0
		MDE_MENGEART_VK = 1
		MDE_MENGEART_VP = 2
		MDE_MENGEART_LAGER = 3
	End Enum
#End Region

#Region "FMOL-22681"

	Public Enum aoAbfBereich
		AbfBereichUnknown = 0
		AbfBereichEinkauf = 1
		AbfBereichVerkauf = 2
		AbfBereichKommissionierung = 3
	End Enum

#End Region

#Region "FMOL-15804 progress bar"
	Public Enum aoAbfProgressBarMode
		AbfNone = 0
		AbfStatus = 1
		AbfPopUp = 2
	End Enum
#End Region

#Region "FMOL-31400"
	''' <remarks>FMOL-31400</remarks>
	Public Enum MdeMengePalettenAenderbarModus
		None
		MengeAenderbarAllAllowed '=MengeAenderbarAllowed = MengeAenderbar
		MengeAenderbarKleinerGleichAllowed '=MengenStueckAenderbar_MaxBasis
		MengeAenderbarGroesserGleichAllowed '=MengenStueckAenderbar_MaxVk
	End Enum
#End Region

#Region "FMOL-32774"
	Public Enum NoActionWarningError
		NoAktion
		ActionWarning
		ActionError
	End Enum

#End Region

#Region "FMOL-41720"
	''' <summary>
	''' The values are fixed identifiers with no meaningful order. Sorting the members is
	''' harmless, but renumbering them is not.
	''' </summary>
	Public Enum SECURITY_APPS
		SECURITY_APP_MDE_UNKNOWN = 0
		SECURITY_APP_MDE_AUTOVERARBEITUNG = 27
		SECURITY_APP_MDE_MDE = 46
		SECURITY_APP_MDE_EK = 28
		SECURITY_APP_MDE_VK = 30
		SECURITY_APP_MDE_INV = 31
		SECURITY_APP_MDE_LAGER = 29
		SECURITY_APP_MDE_KOMMISSIONIERUNG = 60
		SECURITY_APP_MDE_PPS = 58
		SECURITY_APP_MDE_PPS_ZEITERFASSUNG = 81
		SECURITY_APP_PALETTEN = 37
		SECURITY_APP_CHARGEN = 38
		SECURITY_APP_PALETTEN_ETIKETTIERUNG = 39
		SECURITY_APP_LADUNGSTRAEGER = 66
		SECURITY_APP_VERLEIHUNG = 8
		SECURITY_APP_SERIENNUMMERN = 92
		' the blocked-stock app of MdeBasicFunctions (015); number chosen free of the others
		SECURITY_APP_MDE_SPERRLAGER = 93
		' name of MdeBuildInventur (015)
		Inventur = SECURITY_APP_MDE_INV
	End Enum
#End Region

#Region "FMOL-43253 MDE VK Mehrfachbuchungsoptionen"
	''' <summary>
	''' The second member is implicitly 1.
	''' </summary>
	Public Enum MdeOnlineProduktionModusFaBeenden
		FertigungsauftragBeenden = 0
		FertigungsauftragFertigmeldenUndBeenden
	End Enum
#End Region

#Region "FMOL-57663"
	Public Enum abaACCESS_OBJECT_TYPEN
		''' <summary>Möglicher Wert: 108</summary>
		abaACCESS_OBJECT_BOUND_OBJECT_FRAME = 108
		''' <summary>Möglicher Wert: 106</summary>
		abaACCESS_OBJECT_CHECK_BOX = 106
		''' <summary>Möglicher Wert: 111</summary>
		abaACCESS_OBJECT_COMBO_BOX = 111
		''' <summary>Möglicher Wert: 104</summary>
		abaACCESS_OBJECT_COMMAND_BUTTON = 104
		''' <summary>Möglicher Wert: 119</summary>
		abaACCESS_OBJECT_CUSTOM_CONTROL = 119
		''' <summary>Möglicher Wert: 103</summary>
		abaACCESS_OBJECT_IMAGE = 103
		''' <summary>Möglicher Wert: 100</summary>
		abaACCESS_OBJECT_LABEL = 100
		''' <summary>Möglicher Wert: 102</summary>
		abaACCESS_OBJECT_LINE = 102
		''' <summary>Möglicher Wert: 110</summary>
		abaACCESS_OBJECT_LIST_BOX = 110
		''' <summary>Möglicher Wert: 114</summary>
		abaACCESS_OBJECT_OBJECT_FRAME = 114
		''' <summary>Möglicher Wert: 105</summary>
		abaACCESS_OBJECT_OPTION_BUTTON = 105
		''' <summary>Möglicher Wert: 107</summary>
		abaACCESS_OBJECT_OPTION_GROUP = 107
		''' <summary>Möglicher Wert: 124</summary>
		abaACCESS_OBJECT_PAGE = 124
		''' <summary>Möglicher Wert: 118</summary>
		abaACCESS_OBJECT_PAGE_BREAK = 118
		''' <summary>Möglicher Wert: 101</summary>
		abaACCESS_OBJECT_RECTANGLE = 101
		''' <summary>Möglicher Wert: 112</summary>
		abaACCESS_OBJECT_SUB_FORM = 112
		''' <summary>Möglicher Wert: 123</summary>
		abaACCESS_OBJECT_TAB_CTL = 123
		''' <summary>Möglicher Wert: 109</summary>
		abaACCESS_OBJECT_TEXT_BOX = 109
		''' <summary>Möglicher Wert: 122</summary>
		abaACCESS_OBJECT_TOGGLE_BUTTON = 122
	End Enum
#End Region

#Region "FMOL-63839"
	''' <remarks>FMOL-63839</remarks>
	Public Enum MdeSollbelegSperrModus
		'''<summary>Keine Sollbelege sperren</summary>
		None
		'''<summary>Kompletten Sollbeleg sperren</summary>
		Sollbeleg
		'''<summary>Nur diejenige Sollbelegposition sperren, die einen Bezug zu der gescannten Position aufweist </summary>
		SollbelegPosition
	End Enum

#End Region


#Region "FMOL-65049"
	''' <remarks>FMOL-65049</remarks>
	Public Enum MdeZielbelegFortsetzenModus
		''' <remarks>FMOL-65049</remarks>
		None
		''' <remarks>FMOL-65049 (Vorgang)</remarks>
		Vorgang
		''' <remarks>FMOL-65049 (Sollbeleg)</remarks>
		Sollbeleg
		' name of MdeBuildAbfBelege (015)
		NichtFortsetzen = None
		' name of the MDE release (075): continue on the picking process of the Abf document
		Abf = Vorgang
	End Enum

#End Region

#Region "FMOL-78238 Ressourcenliste"
	''' <remarks>FMOL-78238</remarks>
	''' <summary>Resolving of an MDE position's parts list (MdeBuildKomm): a position without parts list is not resolved.</summary>
	Public Enum aoMdePosAuflStueckStueckliste
		NichtAufloesen = MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste
	End Enum

	Public Enum MdeStuecklistenTypen
		MdeStuecklistenTypKeineStueckliste = 0
		MdeStuecklistenTypProduktion = 1
		MdeStuecklistenTypHandel = 2
		MdeStuecklistenTypLeistung = 3
		MdeStuecklistenTypPpsRessourcenliste = 11
	End Enum
#End Region


#Region "FMOL-38407 Online-Produktion im Datenpunkt 0533 'Konfiguration der FA-Freigabe' anzugeben "

	''' <remarks>FMOL-38407</remarks>
	Public Enum MdeStuecklistenModes
		''' <summary> Ohne Stückliste </summary>
		MdeStuecklistenModeKeineStueckliste = 0

		''' <summary> Stückliste ohne weitere Auflösung </summary>
		MdeStuecklistenModeOhneUnterbaugruppen = 1

		''' <summary> Stückliste inklusiv Packstück auflösen </summary>
		MdeStuecklistenModePackstueck = 2

		''' <summary> Alle Stücklisten inkl. Unterbaugruppen auflösen </summary>
		MdeStuecklistenModeMitUnterbaugruppen = 3
	End Enum
#End Region


#Region "FMOL-103487"

	''' <remarks>FMOL-103487</remarks>
	Public Enum MDE_FREIGABE_ARTIKELBEZEICHNUNG_MODES
		''' <remarks>FMOL-103487</remarks>
		AUS_BELEG = 0
		''' <remarks>FMOL-103487</remarks>
		AUS_ARTIKEL_BEZEICHNUNG = 1
		''' <remarks>FMOL-103487</remarks>
		AUS_ARTIKEL_MATCHCODE = 2
	End Enum
#End Region


#Region "FMOL-107589 WE Nachbuchung handling"
	''' <summary>
	''' Only -1 releases the item. Zero and the positive values all skip the release, and 1 and
	''' 2 differ only in which position supplies the quantity for the target document.
	''' </summary>
	Public Enum MdeFreigabeModusArtikel
		Freigeben = -1
		NichtFreigeben = 0
		NichtFreigebenInZielbelegEinfuegenMengeByVorPos = 1
		NichtFreigebenInZielbelegEinfuegenMengeByReferenzPos = 2
	End Enum
#End Region

#Region "FMOL-116056"
	Public Enum MdeLosgroesseModus
		None
		MinimaleLosgroesse
		MaximaleLosgroesse
		' name of the PPS converter (015)
		KeineLosgroesse = None
	End Enum
#End Region

	''' <summary>Check of a pallet reported by production against stock (MdeBelegart.MdePruefModePalInBest): none, error
	''' when already in stock, warning when already in stock.</summary>
	Public Enum MdePruefModePalInBest
		varanPruefungKeine = 0
		varanPruefungObbdNichtImBestd = 1
		varanPruefungObbdImBestd = 2
	End Enum

#Region "Positionstypen"
	''' <summary>
	''' The document position types use 0 to 6. Types specific to capture start at 1000, and -99
	''' marks a type that is not set.
	''' </summary>
	Public Enum aoMdePositionsTypen
		MdePositionsTypNichtDefiniert = -99
		MdePositionsTypTitel = 0
		MdePositionsTypArtikel = 1
		MdePositionsTypZwischensumme = 2
		MdePositionsTypText = 3
		MdePositionsTypAlternativ = 4
		MdePositionsTypAnzahlungFuerLeistung = 5
		MdePositionsTypAnzahlungOhneLeistung = 6
		MdePositionsTypPalette = 1000
		MdePositionsTypKommissionierungStart = 1001
		MdePositionsTypKommissionierungEnde = 1002
		' name of the document import (121): a goods line
		ALI_KZ_WARENPOS = MdePositionsTypArtikel
		' names of the reservation release (017): the goods lines whose references it reads
		Position = MdePositionsTypArtikel
		Positionsdaten = MdePositionsTypArtikel
		' names of the MDE pallets (016): goods lines, text lines, pallet (handling unit) lines, picking start/end
		Artikelposition = MdePositionsTypArtikel
		aoMdePosTypArtikel = MdePositionsTypArtikel
		MdePosTypArtikel = MdePositionsTypArtikel
		ACP_POSITIONSTYPE_ARTIKEL = MdePositionsTypArtikel
		ArtikelDicht = MdePositionsTypArtikel
		aoMdePositionsTypen = MdePositionsTypArtikel
		Lagerbuchung = MdePositionsTypArtikel
		Comment = MdePositionsTypText
		aoMdePositionsTypenINFO = MdePositionsTypText
		Handlingseinheit = MdePositionsTypPalette
		MDE_REF_PAL = MdePositionsTypPalette
		POS_PALETTE = MdePositionsTypPalette
		POS_HEAD = MdePositionsTypKommissionierungStart
		POS_VEP_END = MdePositionsTypKommissionierungEnde
		' types of their own of 016 (its switches list them beside the ones above)
		MDE_REF_PAL_IN_PAL = 1003
		POS_VEP_ERROR = 1004
		LagerUmlag = 1005
		KunObjekt = 1006
		KunKommi = 1007
		VonLagerplatz = 1008
		ZielLagerplatzRf = 1009
		zwischenadresse = 1010
		aoMdePositionsTypen_Teilmenge = 1011
		MdePosTypErrorInvalidWorkflowStatus = 1012
		MdePosTypErrorArtikelGeloescht = 1013
		MdePosEtikett = 1014
		' the picked (pallet-carrying) text line of 016's purchase pallet-in-pallet, listed beside Comment
		KunText = 1015
	End Enum
#End Region

	''' <summary>Values of MdeBelegart.SollChargenModus / SollSeriennummernModus / SollVersandeinheitenModus, which the
	''' MdeBelegarten functions return as Short (0 = the document type has no target entries of that kind); name of the
	''' reservation release (017).</summary>
	Public NotInheritable Class aoMdeSollModusTypen
		Public Const Nicht_Vorhanden As Short = 0
	End Class

	''' <summary>Delivery-date check of the release (BehaviourConfiguration.CheckLieferterminMode, the numbers of 075's
	''' BelegPositionLieferterminCheckMode): no check, message only, message and stop.</summary>
	Public Enum MdeBelegfreigabeChBoxMode As Short
		Unchecked = 0
		Indeterminate = 1
		Checked = 2
	End Enum

End Class


''' <summary>
''' Pairs one capture position with its production feedback. The document position and the
''' parts-list entry are attached later and stay Nothing until set.
''' </summary>
Public Class MdeOnlineProduktionItem
	Implements IDisposable

	Private _mdePos As MdeBelegPosition
	Private _belPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition = Nothing
	Private _belPosSt As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste = Nothing
	Private _rueckmeldung As Rueckmeldung = Nothing
	Private _id As Integer = 0

	Public Sub New(ByVal mdePos As MdeBelegPosition,
				   ByVal rm As Rueckmeldung)

		' Both core references are required at construction. Only Dispose sets them back to
		' Nothing.
		If mdePos Is Nothing Then Throw New ArgumentNullException(NameOf(mdePos))
		If rm Is Nothing Then Throw New ArgumentNullException(NameOf(rm))

		_mdePos = mdePos
		_rueckmeldung = rm

	End Sub

	Public Property BelPos() As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition
		Get
			Return _belPos
		End Get
		Set(value As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition)
			_belPos = value
		End Set
	End Property

	Public Property BelPosSt() As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste
		Get
			Return _belPosSt
		End Get
		Set(value As Renlarex.OfficeLine.Wawi.BelegEngine.BelegStueckliste)
			_belPosSt = value
		End Set
	End Property

	Public ReadOnly Property Rueckmeldung() As Rueckmeldung
		Get
			Return _rueckmeldung
		End Get
	End Property

	Public ReadOnly Property MdePos() As MdeBelegPosition
		Get
			Return _mdePos
		End Get
	End Property

	Public Property ID() As Integer
		Get
			Return _id
		End Get
		Set(value As Integer)
			_id = value
		End Set
	End Property

	''' <summary>
	''' Only drops the references. None of the referenced objects is disposed here, so whoever
	''' created them stays responsible for them. After this call MdePos and Rueckmeldung return
	''' Nothing.
	''' </summary>
	Private Sub DisposeObjects()

		If _mdePos IsNot Nothing Then
			_mdePos = Nothing
		End If

		If _rueckmeldung IsNot Nothing Then
			_rueckmeldung = Nothing
		End If

		If _belPos IsNot Nothing Then
			_belPos = Nothing
		End If

		If _belPosSt IsNot Nothing Then
			_belPosSt = Nothing
		End If

	End Sub

	''' <summary>
	''' Called with False, this does nothing, because the class holds no unmanaged state of its
	''' own.
	''' </summary>
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			DisposeObjects()
		End If
	End Sub

	''' <summary>
	''' Can be called more than once, since clearing references that are already Nothing has no
	''' effect. SuppressFinalize has no finalizer in this class to skip, but it covers derived
	''' classes that add one.
	''' </summary>
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

End Class

''' <summary>
''' Positions keyed by CollectionKey. A position with an empty key gets a generated key when it
''' is inserted.
''' </summary>
Public Class MdePositionen
	Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MdeBelegPosition)

	''' <summary>
	''' A counter per collection instance that never goes down on removal. Generated keys are
	''' therefore not reused within one instance, for example "1", "2", "3" even after "2" is
	''' removed.
	''' </summary>
	Dim lastIndex As Integer = 0

	''' <summary>
	''' KeyedCollection calls this on insert. A Nothing item fails on the CollectionKey access.
	''' </summary>
	Protected Overrides Function GetKeyForItem(ByVal item As MdeBelegPosition) As String
		' The generated key is written into the item itself, so the item keeps it if it is
		' later added to another collection.
		If String.IsNullOrEmpty(item.CollectionKey) Then
			lastIndex += 1
			item.CollectionKey = lastIndex.ToString()
		End If

		Return item.CollectionKey
	End Function

	''' <summary>
	''' Public entry point that refuses positions without a Parent, so a position cannot be
	''' inserted without being attached to its document.
	''' </summary>
	Public Overloads Sub Add(ByVal mdePos As MdeBelegPosition)
		If mdePos.Parent Is Nothing Then
			Throw New OfficeLineException(String.Format("Positionen dürfen nicht direkt eingefügt werden. Methode '{0}' verwenden.", "addPosition"))
		End If

		' The position goes into Parent.MdePositionenAll, which is not necessarily this
		' instance.
		mdePos.Parent.MdePositionenAll.AddItem(mdePos)
	End Sub
	''' <summary>
	''' Inserts directly, with no Parent check. A key that is already present makes
	''' KeyedCollection throw.
	''' </summary>
	Public Overloads Sub AddItem(ByVal mdePos As MdeBelegPosition)
		MyBase.Add(mdePos)
	End Sub
	Public Overloads Sub RemoveAt(index As Integer)
		MyBase.RemoveAt(index)
	End Sub
	''' <summary>
	''' Returns False when the item is not in the collection.
	''' </summary>
	Public Overloads Function Remove(ByVal item As MdeBelegPosition) As Boolean
		Return MyBase.Remove(item)
	End Function

	''' <summary>
	''' Returns False when no position has this key.
	''' </summary>
	Public Overloads Function Remove(ByVal key As String) As Boolean
		Return MyBase.Remove(key)
	End Function

End Class
