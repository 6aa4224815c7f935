' Keeps a pallet label job's quantities consistent across several units, and releases, locks, ends
' and stores the job. Every quantity setter first puts a base quantity, unit and factors into
' shared fields, then calls Recalc. Recalc derives the quantity in the current kind, the trade
' units and the consumer units from that base, and then the layer layout through RecalcPackschema.
' Target quantities follow the same scheme in SetSollmenge and the two RefreshSollmengen methods,
' which convert in opposite directions. Freigeben runs a before hook, validation and workplace
' checks and optional batch creation, saves the status, and then runs the applicator job and an
' after hook.
Option Explicit On
Option Strict On

Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Partial Public Class EtikettenJob

	' --------------------------------------------------------------------------
	#Region " interne Laufzeitvariablen..."

	' Sollmenge

	' Mengeneinheit

	' Lagereinheit, Verkaufseinheit, Verpackungseinheit, USER_MengeartHandelseinheit, USER_UmrechnungPaletteVerpackungsEinheit

	' Menge, Mengen

	#End Region

	' --------------------------------------------------------------------------
	#Region "MGE, incl. UoM, gesamt: 5 Groups: MengenGruppeOneMGE"

	#Region "Mix 1: Haupt-Properties (Methoden und Properties)"

	#Region " Properties und Methoden..."

	#Region ":: zentrale Daten..."

	' JobId = PrimaryKey
	' FaId = FK des Ziels

	#End Region

	#Region ":: Arbeitsplatz "

	#End Region

	#Region ":: Ziellager "

	#Region " :: laden (initialisieren)"

	#End Region

	#Region " :: Freigabe "

	#End Region

	#Region " :: Automatisches Ende"
	#End Region

	#End Region

	#Region ":: laden und synchronisieren...."

	#End Region

	#Region " :: Mengen "
	''' <summary>
	''' Sets the consumer unit kind and quantity together and derives the base quantity from them.
	''' Kinds 0 to 3 take their factor from the article's own factors. Kind -1 takes unit, factor
	''' and count per trade unit from the caller and reaches the base through the trade units
	''' instead. The ByRef factor is only read, never written back.
	''' </summary>
	Public Sub SetMengeVerbrauchereinheit(ByVal menge As Decimal, ByVal mengeart As Short, ByVal mengeneinheit As String, ByVal mengeVerbrauchereinheitenJeHandelseinheit As Decimal, ByRef MengenUmrechnung As Double)
		Dim umrechnung As Double
		Dim mengeBasisNeu As Decimal
		Dim jeHandelseinheit As Decimal
		Dim abbrechen As Boolean
		Dim fehlerText As String
		Dim einheit As String = ""
		Dim handelseinheiten As Decimal

		' This first pass only picks the factor and unit; the second Select applies them to the
		' fields.
		Select Case mengeart
			Case 0
				_mengeBasis = menge
				umrechnung = 1
				einheit = _mengeBasisEinheit
			Case 1
				umrechnung = CDbl(MengeVkUmrechnung)
				einheit = _mengeVkEinheit
			Case 2
				' The packing factor is relative to the sales unit, so both are multiplied to
				' reach the base unit, e.g. Vp 6 and Vk 10 give 60.
				umrechnung = CDbl(MengeVpUmrechnung * MengeVkUmrechnung)
				einheit = _mengeVpEinheit
			Case 3
				umrechnung = CDbl(MengeLagerUmrechnung)
				einheit = _mengeLagerEinheit
			Case -1
				' Kind -1 has no article factor to fall back on, so a missing unit name aborts
				' with OfficeLineException 5003 before any field is changed.
				If IsNothing(mengeneinheit) Or IsNothing(mengeVerbrauchereinheitenJeHandelseinheit) Then abbrechen = True
				If Info.IsNullOrEmpty(mengeneinheit) Then abbrechen = True
				If abbrechen Then
					fehlerText = StringHelper.ReplaceParameters([Const].LoadResString(1004), New Object() {[Const].LoadResString(2000), ConversionHelper.ToString(mengeneinheit)})
					Throw New OfficeLineException(5003, "abaPalettenEtikettenJob::SetMengeVerbrauchereinheit: " & fehlerText)
				End If
				umrechnung = ConversionHelper.ToDouble(MengenUmrechnung)
				einheit = ConversionHelper.ToString(mengeneinheit)
				jeHandelseinheit = ConversionHelper.ToDecimal(mengeVerbrauchereinheitenJeHandelseinheit)
		End Select

		Select Case mengeart
			Case 0 To 3
				_mengeVerbrauchereinheitUmrechnung = umrechnung
				MEVerbrauchereinheit = einheit
				_mengeartVerbrauchereinheit = mengeart
				' The base is cleared first so that a zero factor leaves a base of 0 rather than
				' the previous value.
				_mengeBasis = 0
				If Not (umrechnung = 0) Then
					' Direct multiplication, e.g. 4 units at a factor of 2.5 give a base of 10,
					' passed through Mathematic.Round with _mengeBasisNks places.
					mengeBasisNeu = Mathematic.Round(CDec(CDbl(menge) * umrechnung), _mengeBasisNks)
					_mengeBasis = mengeBasisNeu
				End If
			Case -1
				handelseinheiten = 0
				_mengeartVerbrauchereinheit = mengeart
				MEVerbrauchereinheit = einheit
				_mengeVerbrauchereinheitenJeHandelseinheit = jeHandelseinheit
				' The quantity is first turned into trade units with the caller's count per trade
				' unit; with a count of 0 no transformation happens and 0 trade units are used.
				If jeHandelseinheit <> 0 Then handelseinheiten = ArtikelMengen.Transform(menge, jeHandelseinheit, False, MengeHandelseinheitNks, 0)
				_mengeHandelseinheiten = handelseinheiten
				_menge = 0
				_mengeBasis = 0
				' The trade units are then converted to base with the factor of the trade unit's
				' own kind; any other kind leaves mengeBasisNeu at 0.
				Select Case _mengeartHandelseinheit
					Case 0
						mengeBasisNeu = Mathematic.Round(handelseinheiten, _mengeBasisNks)
					Case 1
						mengeBasisNeu = ArtikelMengen.Transform(handelseinheiten, _mengeVkUmrechnung, True, _mengeBasisNks, 0)
					Case 2
						mengeBasisNeu = ArtikelMengen.Transform(handelseinheiten, _mengeVpUmrechnung * _mengeVkUmrechnung, True, _mengeBasisNks, 0)
					Case 3
						mengeBasisNeu = ArtikelMengen.Transform(handelseinheiten, _mengeLagerUmrechnung, True, _mengeBasisNks, 0)
					Case -1
						mengeBasisNeu = ArtikelMengen.Transform(handelseinheiten, MengeHandelseinheitUmrechnung, True, _mengeBasisNks, 0)
				End Select
				_mengeBasis = mengeBasisNeu
				' The effective factor is derived back from the result, e.g. a base of 300 for 50
				' consumer units gives 6; for a quantity of 0 the caller's factor is kept.
				If menge <> 0 Then umrechnung = CDbl(mengeBasisNeu) / CDbl(menge)
				_mengeVerbrauchereinheitUmrechnung = umrechnung
		End Select

		' Recalc overwrites _menge, the trade and consumer units and the consumer factor set
		' above, deriving them from the stored base and count per trade unit.
		Recalc()
	End Sub

	''' <summary>
	''' Switches the consumer unit kind while keeping the base quantity. Kinds 0 to 3 derive the
	''' count per trade unit from the factors. Kind -1 takes it from the caller and needs a unit
	''' name, otherwise OfficeLineException 5003 is raised.
	''' </summary>
	Public Sub SetMengeartVerbrauchereinheit(ByVal mengeart As Short, Optional ByVal mengeneinheit As Object = Nothing, Optional ByVal mengeVerbrauchereinheitenJeHandelseinheit As Decimal = 0D, Optional ByVal mengenUmrechnung As Object = Nothing)
		Dim umrechnung As Double
		Dim fehlerText As String
		Dim einheit As String = ""
		Dim jeHandelseinheit As Decimal
		Dim abbrechen As Boolean = False

		Select Case mengeart
			Case 0
				' Consumer units in the new kind are computed here from the unchanged base, but
				' Recalc later replaces them with a value derived from the trade units and the
				' count per trade unit.
				_mengeVerbrauchereinheiten = _mengeBasis
				umrechnung = 1
				einheit = _mengeBasisEinheit
			Case 1
				_mengeVerbrauchereinheiten = ArtikelMengen.Transform(_mengeBasis, MengeVkUmrechnung, False, MengeVkNks, 0)
				umrechnung = CDbl(MengeVkUmrechnung)
				einheit = _mengeVkEinheit
			Case 2
				_mengeVerbrauchereinheiten = ArtikelMengen.Transform(_mengeBasis, MengeVpUmrechnung * MengeVkUmrechnung, False, MengeVpNks, 0)
				umrechnung = CDbl(MengeVpUmrechnung * MengeVkUmrechnung)
				einheit = _mengeVpEinheit
			Case 3
				_mengeVerbrauchereinheiten = ArtikelMengen.Transform(_mengeBasis, MengeLagerUmrechnung, False, MengeLagerNks, 0)
				umrechnung = CDbl(MengeLagerUmrechnung)
				einheit = _mengeLagerEinheit
			Case -1
				If IsNothing(mengeneinheit) Or IsNothing(mengeVerbrauchereinheitenJeHandelseinheit) Then abbrechen = True
				If Info.IsNullOrEmpty(mengeneinheit) Then abbrechen = True
				If abbrechen Then
					fehlerText = StringHelper.ReplaceParameters([Const].LoadResString(1004), New Object() {[Const].LoadResString(2000), ConversionHelper.ToString(mengeneinheit)})
					Throw New OfficeLineException(5003, "abaPalettenEtikettenJob::SetMengeartVerbrauchereinheit: " & fehlerText)
				End If
				umrechnung = ConversionHelper.ToDouble(mengenUmrechnung)
				einheit = ConversionHelper.ToString(mengeneinheit)
				jeHandelseinheit = ConversionHelper.ToDecimal(mengeVerbrauchereinheitenJeHandelseinheit)
		End Select

		Select Case mengeart
			Case 0 To 3
				_mengeartVerbrauchereinheit = mengeart
				MEVerbrauchereinheit = einheit
				' The caller's count is stored only briefly; the next call replaces it with the
				' ratio of the trade and consumer factors.
				jeHandelseinheit = ConversionHelper.ToDecimal(mengeVerbrauchereinheitenJeHandelseinheit)
				_mengeVerbrauchereinheitenJeHandelseinheit = jeHandelseinheit
				_mengeVerbrauchereinheitUmrechnung = umrechnung
				' Must run before Recalc, which derives the consumer units from this count.
				RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit()
			Case -1
				_mengeartVerbrauchereinheit = mengeart
				MEVerbrauchereinheit = einheit
				jeHandelseinheit = ConversionHelper.ToDecimal(mengeVerbrauchereinheitenJeHandelseinheit)
				_mengeVerbrauchereinheitenJeHandelseinheit = jeHandelseinheit
				' For kind -1 the factor is left at 0 here; Recalc sets it to base divided by
				' consumer units when the consumer units are nonzero.
				_mengeVerbrauchereinheitUmrechnung = 0
		End Select

		Recalc()
	End Sub

	''' <summary>
	''' Sets the job's quantity from a quantity given in the kind mengeart (0 base, 1 sales, 2 packing, 3 stock, -1 the
	''' trade unit's own factor) as base quantity, then recalculates the other quantities.
	''' </summary>
	Public Sub SetMenge(ByVal menge As Decimal, ByVal mengeart As Short)
		' Kind 0 and any unknown kind keep the factor 1.
		Dim umrechnung As Decimal = 1
		Select Case mengeart
			Case 1
				umrechnung = MengeVkUmrechnung
			Case 2
				umrechnung = MengeVkUmrechnung * MengeVpUmrechnung
			Case 3
				umrechnung = MengeLagerUmrechnung
			Case -1
				umrechnung = MengeHandelseinheitUmrechnung
		End Select
		' The True flag is the direction this class uses wherever a quantity becomes a base
		' quantity; Recalc uses False for the way back.
		_mengeBasis = ArtikelMengen.Transform(menge, umrechnung, True, _mengeBasisNks, 0)
		Recalc()
	End Sub

	''' <summary>
	''' Sets the target quantity in the unit of the host's quantity kind and its base quantity.
	''' </summary>
	Private Sub SetSollmenge(ByVal menge As Decimal, ByVal mengenart As ArtikelMengenart)
		' ArtikelMengenart values map to the numeric kinds 1 to 3 used elsewhere; all other values
		' fall back to kind 0 with the base unit.
		Select Case mengenart
			Case ArtikelMengenart.MengeVerkaufsumrechnung
				_sollmengeArt = 1
				_sollmengeEinheit = _mengeVkEinheit
			Case ArtikelMengenart.MengeVerpackungsumrechnung
				_sollmengeArt = 2
				_sollmengeEinheit = _mengeVpEinheit
			Case ArtikelMengenart.MengeLagerUmrechnung
				_sollmengeArt = 3
				_sollmengeEinheit = _mengeLagerEinheit
			Case Else
				_sollmengeArt = 0
				_sollmengeEinheit = _mengeBasisEinheit
		End Select
		_sollmenge = menge
		' The base target is derived right away so that it matches the new target and kind.
		RefreshSollmengen()
	End Sub

	''' <summary>
	''' Derives the base target from the target in its kind, using the same factors as SetMenge; a
	''' kind outside 0 to 3 leaves the base target unchanged.
	''' </summary>
	Public Sub RefreshSollmengen()
		Dim faktor As Decimal
		Dim nks As Short = MengeBasisNks
		Select Case SollmengeArt
			Case 0
				_sollmengeBasis = SollMenge
			Case 1
				faktor = MengeVkUmrechnung
				_sollmengeBasis = ArtikelMengen.Transform(SollMenge, faktor, True, nks, 0)
			Case 2
				faktor = MengeVkUmrechnung * MengeVpUmrechnung
				_sollmengeBasis = ArtikelMengen.Transform(SollMenge, faktor, True, nks, 0)
			Case 3
				faktor = MengeLagerUmrechnung
				_sollmengeBasis = ArtikelMengen.Transform(SollMenge, faktor, True, nks, 0)
		End Select
	End Sub

	''' <summary>
	''' Reverse of RefreshSollmengen: derives the target in its kind from the base target, rounded
	''' to the decimals of that unit, e.g. MengeVpNks for kind 2.
	''' </summary>
	Public Sub RefreshSollmengen2()
		Select Case SollmengeArt
			Case 0
				_sollmenge = SollMengeBasis
			Case 1
				_sollmenge = ArtikelMengen.Transform(SollMengeBasis, MengeVkUmrechnung, False, MengeVkNks, 0)
			Case 2
				_sollmenge = ArtikelMengen.Transform(SollMengeBasis, MengeVkUmrechnung * MengeVpUmrechnung, False, MengeVpNks, 0)
			Case 3
				_sollmenge = ArtikelMengen.Transform(SollMengeBasis, MengeLagerUmrechnung, False, MengeLagerNks, 0)
		End Select
	End Sub

	''' <summary>
	''' Derives every dependent quantity from _mengeBasis and the stored factors, and ends with the
	''' layer layout. It is the common last step of the setters, so any value a setter must keep has
	''' to live outside the fields reset here.
	''' </summary>
	Public Sub Recalc()
		Try
			_menge = 0
			_mengeHandelseinheiten = 0
			_mengeVerbrauchereinheiten = 0
			' Kind -1 has no factor of its own here, so _menge stays 0 for it, as for unknown
			' kinds.
			Select Case Mengeart
				Case 0
					_menge = _mengeBasis
				Case 1
					_menge = ArtikelMengen.Transform(_mengeBasis, MengeVkUmrechnung, False, MengeNks, 0)
				Case 2
					_menge = ArtikelMengen.Transform(_mengeBasis, MengeVpUmrechnung * MengeVkUmrechnung, False, MengeVpNks, 0)
				Case 3
					_menge = ArtikelMengen.Transform(_mengeBasis, MengeLagerUmrechnung, False, MengeLagerNks, 0)
				Case -1
			End Select
			' Without a trade unit factor the trade units stay 0.
			If _mengeHandelseinheitUmrechnung <> 0 Then _mengeHandelseinheiten = ArtikelMengen.Transform(_mengeBasis, MengeHandelseinheitUmrechnung, False, MengeHandelseinheitNks, 0)
			_mengeVerbrauchereinheiten = 0
			_mengeVerbrauchereinheitUmrechnung = 0
			Dim nks As Short = MengeVerbrauchereinheitNks
			' Consumer units come from the trade units and the count per trade unit, not from the
			' consumer factor, so the factor is recomputed afterwards, e.g. a base of 600 and 60
			' consumer units give 10.
			If _mengeVerbrauchereinheitenJeHandelseinheit <> 0 Then
				_mengeVerbrauchereinheiten = ArtikelMengen.Transform(_mengeHandelseinheiten, _mengeVerbrauchereinheitenJeHandelseinheit, True, nks, 0)
				If _mengeVerbrauchereinheiten <> 0 Then _mengeVerbrauchereinheitUmrechnung = CDbl(_mengeBasis) / CDbl(_mengeVerbrauchereinheiten)
			End If
			' The layer layout depends on the trade units just computed, so it has to run last.
			RecalcPackschema()
		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Recomputes the number of consumer units per trade unit after either unit kind has changed.
	''' </summary>
	Public Sub RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit()
		Dim umrechnungHandelseinheit As Decimal
		Dim umrechnungVerbrauchereinheit As Decimal
		Try
			Dim ergebnis As Decimal
			' The factors picked below are both relative to the base unit, so their quotient is a
			' count of consumer units per trade unit.
			Select Case _mengeartHandelseinheit
				Case 0
					umrechnungHandelseinheit = 1
				Case 1
					umrechnungHandelseinheit = _mengeVkUmrechnung
				Case 2
					umrechnungHandelseinheit = _mengeVkUmrechnung * _mengeVpUmrechnung
				Case 3
					umrechnungHandelseinheit = _mengeLagerUmrechnung
				Case -1
					umrechnungHandelseinheit = _mengeBasis
					If _mengeHandelseinheiten <> 0 Then ergebnis = _mengeVerbrauchereinheiten / _mengeHandelseinheiten
			End Select
			Select Case _mengeartVerbrauchereinheit
				Case 0
					umrechnungVerbrauchereinheit = 1
				Case 1
					umrechnungVerbrauchereinheit = _mengeVkUmrechnung
				Case 2
					umrechnungVerbrauchereinheit = _mengeVkUmrechnung * _mengeVpUmrechnung
				Case 3
					umrechnungVerbrauchereinheit = _mengeLagerUmrechnung
				Case -1
					If _mengeHandelseinheiten <> 0 Then ergebnis = _mengeVerbrauchereinheiten / _mengeHandelseinheiten
			End Select
			' For fixed kinds the count per trade unit is the ratio of the two factors, e.g. trade
			' = packing (10 × 6 = 60) and consumer = sales (10) give 6. A consumer factor of 0
			' gives 0. For kind -1 the count
			' comes from the current quantities instead, and is 0 when there are no trade units.
			If Not (_mengeartVerbrauchereinheit = -1) Then
				ergebnis = 0
				If umrechnungVerbrauchereinheit <> 0 Then ergebnis = umrechnungHandelseinheit / umrechnungVerbrauchereinheit
			Else
				ergebnis = 0
				If _mengeHandelseinheiten <> 0 Then ergebnis = _mengeVerbrauchereinheiten / _mengeHandelseinheiten
			End If
			_mengeVerbrauchereinheitenJeHandelseinheit = ergebnis
		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Fits the trade units into layers. A fixed count per layer sets the number of layers, rounded
	''' up; otherwise a fixed number of layers sets the count per layer, raised until all units fit.
	''' E.g. 25 units at 10 per layer give 3 layers, and 25 units on 4 layers give 7 per layer.
	''' </summary>
	Public Sub RecalcPackschema()
		Try
			Dim anzahlJeLage As Integer
			Dim lagen As Integer = AnzahlLagen
			anzahlJeLage = AnzahlIEKartonProLage
			If anzahlJeLage <> 0 Then
				lagen = ConversionHelper.ToInt32(Fix(MengeHandelseinheiten / anzahlJeLage))
				If MengeHandelseinheiten Mod anzahlJeLage > 0 Then lagen += 1
			ElseIf lagen <> 0 Then
				anzahlJeLage = ConversionHelper.ToInt32(Fix(MengeHandelseinheiten / lagen))
				' With positive layers each pass adds lagen to the product, so the loop ends; the
				' guard stops it for a negative layer count.
				Do While anzahlJeLage * lagen < MengeHandelseinheiten
					If Not (lagen > 0) Then Exit Do
					anzahlJeLage += 1
				Loop
			End If
			' With a positive quantity, at least one layer and one unit per layer are kept.
			If MengeHandelseinheiten > 0 And anzahlJeLage <= 0 Then anzahlJeLage = 1
			If MengeHandelseinheiten > 0 And lagen <= 0 Then lagen = 1
			AnzahlIEKartonProLage = anzahlJeLage
			AnzahlLagen = lagen
		Catch ex As Exception
			Throw
		End Try
	End Sub
	#End Region

	#Region " :: Validieren "
	''' <summary>
	''' Releases the job. Returns False for a job without JobId, a veto from the before hook,
	''' validation errors, or warnings when cancelOnWarnings is set. Every exception thrown inside,
	''' including those of the checks below, is logged into Errors and also yields False.
	''' </summary>
	Public Function Freigeben(cancelOnWarnings As Boolean, mitApplikator As Boolean) As Boolean
		Try
			If Me.JobId = 0 Then Return False
			Dim res As Boolean = False

			Dim charge As String = ""
			Dim charge_verfall As Date = Date.FromOADate(0)

			' The hook gets a context built from this job; its CancelFreigeben flag is read after
			' the call.
			Dim garritix As GARRITIXContextEtikettenJob = New GARRITIXContextEtikettenJob(Me)

			Dim ILookupTblPLA As Integer
			Dim zielLagerKennung As String

			' --- ExecuteGARRITIX > EtikettenJob::Freigeben (before)
			_man.ExecuteGARRITIX("belnetorPalettenEtikettenJob.BeforeFreigeben", garritix)
			If (garritix.Errors.NumberOfErrors > 0) Then
			End If
			' A GARRITIX handler can veto the release before any check runs or anything is written.
			If garritix.CancelFreigeben Then Return False
			garritix = Nothing
			' ---------------------------------------------------

			If (Me.IstFaBeendet()) Then
				Throw New OfficeLineException(5003, String.Format("Fertigungsauftrag '{0}' ist bereits beendet", Me.FaId))
			End If

			If (Info.IsNullOrEmpty(Me.Arbeitsplatz)) Then
				Throw New OfficeLineException(5003, String.Format("Arbeitsplatz '{0}' ist ungültig", Me.Arbeitsplatz))
			End If

			' A missing target place is accepted only for jobs without stock management and
			' without a production order.
			If (Me.ZielLagerplatzId <= 0) Then
				If (Me.MitLagerfuehrungTmp = True Or Me.FaId > 0) Then
					Throw New OfficeLineException(5003, "Ziellagerplatz ist ungültig")
				End If
			End If

			If (Not _config.ValidatePalettenEtikett(Me.Errors)) Then
				Return False
			End If

			If (Me.Errors.NumberOfErrors > 0) Then
				Return False
			End If

			' Warnings block the release only when the caller asks for it.
			If (cancelOnWarnings And Me.Errors.NumberOfWarnings > 0) Then
				Return False
			End If

			' The place is resolved to its storage key here and shown in Ziellager further down.
			zielLagerKennung = Tools.Lagerplatz2Lagerkennung(_man, Me.ZielLagerplatzId)

			' ------------------------------------------------------
			' Arbeitsplatz darf nicht von anderen Aufträgen verwendet werden
			If Me.ActiveJobOnArbeitsplatzExists() Then
				' With cancelOnWarnings, an occupied workplace aborts through the Catch; otherwise
				' ActiveJobOnArbeitsplatzSperren is called and the release continues.
				If (cancelOnWarnings) Then
					Throw New OfficeLineException(5003, StringHelper.ReplaceString([Const].LoadResString(1005), Me.Arbeitsplatz))
				Else
					Me.ActiveJobOnArbeitsplatzSperren()
				End If
			End If

			' Prüfen ob bereits gebuchte Mengen vorhanden sind
			Dim lVPPrim As Decimal
			Dim lVKPrim As Decimal
			Dim lVPSek As Decimal

			lVPPrim = 0
			lVKPrim = 0
			lVPSek = 0
			' Already printed quantities are read into the three ByRef variables only for jobs
			' with a production order; otherwise they stay 0.
			If (Me.FaId > 0) Then
				With New BasicFunctions
					' Lagerfuehrung via dieses Programm
					.PalettenFAGetMengenGedruckt(_man, Me.FaId, lVPPrim, lVKPrim, lVPSek, Nothing, Nothing)
				End With
			End If

			If (Me.FaId > 0 And Me.ZielLagerplatzId > 0) Then
				Dim lQueryStr As String
				lQueryStr = String.Format("Mandant = {0} AND BelID = {1}", _man.Id, Me.FaId)
				ILookupTblPLA = ConversionHelper.ToInt32(_man.MainDevice.Lookup.GetValue("PlatzID", TblFa, lQueryStr, ""))
				If (ILookupTblPLA <> Me.ZielLagerplatzId) Then
				End If
			End If

			' Anzeigefeld ändern anstelle einer Fehlermeldung
			Me.Ziellager = zielLagerKennung

			' Chargen anlegen, falls in Menge enthalten
			If (Me._chargenpflicht > 0 AndAlso ConversionHelper.ToInt32(_man.PropertyManager.GetValue(CType(&HEE9CF3A, CSPropertyKey))) = 1) Then
				Dim itemCharge As ChargenItem = New ChargenItem(_man, Me.Artikelnummer, Me.AuspraegungId, charge)
				With itemCharge
					CType(itemCharge, belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem).Verfallsdatum = charge_verfall
					itemCharge.ErstelltDatum = System.DateTime.Now
					itemCharge.MaschinenNr = Arbeitsplatz
					itemCharge.FaBelID = Me.FaId
					itemCharge.SchichtID = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtID(_man)
				End With

				' Me.Errors is passed in, and a Nothing result leaves charge empty.
				itemCharge = ChargenFunctions.CreateCharge(_man, itemCharge, "", False, _man.UserDefinedFieldManager.GetUserDefinedFields("Charge"), Me.Errors, True)
				charge = ""
				If (Not (itemCharge Is Nothing)) Then charge = CType(itemCharge, belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem).Charge
				itemCharge = Nothing
			End If

			' The status is saved before the applicator job and the after-GARRITIX run, so a failure
			' there leaves the job released while Freigeben returns False.
			Me.IstFreigegeben = True
			Me.FreigegebenVon = _man.Benutzer.Name
			Me.Freigabedatum = Date.Today
			SaveFreigabeStatus()

			' The applicator job is released only on request, and only after the status has been
			' saved.
			If (mitApplikator) Then
				Me.ApplikatorDruckjobFreigeben()
			End If

			' --- ExecuteGARRITIX > EtikettenJob::Freigeben (after)
			garritix = New GARRITIXContextEtikettenJob(Me)
			' The after hook gets a fresh context that already reflects the released state.
			_man.ExecuteGARRITIX("belnetorPalettenEtikettenJob.AfterFreigeben", garritix)
			If (garritix.Errors.NumberOfErrors > 0) Then
			End If
			garritix = Nothing
			' ---------------------------------------------------

			Return Not (res)

		Catch ex As Exception
			belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
			Return False
		End Try
	End Function

	#End Region

	#Region " :: Sperren "
	''' <summary>
	''' Withdraws the release and saves it at once; unlike Beenden, it leaves the applicator job
	''' untouched.
	''' </summary>
	Public Sub Sperren()
		Me.IstFreigegeben = False
		SaveFreigabeStatus()
	End Sub

	''' <summary>
	''' Freigabeprozess aufheben
	''' </summary>
	Public Sub Beenden()
		' The ended flag is saved before the applicator job is ended.
		Me.IstBeendet = True
		SaveFreigabeStatus()

		ApplikatorDruckjobBeenden()
	End Sub
	#End Region


#End Region

#End Region
#End Region

	''' <summary>
	''' Writes layout, unit and label settings to every ELBELORArtikel row of this client with the
	''' article number. Returns False without writing when Artikelnummer is empty. IstVk selects the
	''' sales label columns instead of the production ones.
	''' </summary>
	Public Function Save2Stammdaten(ByVal Bericht As String, ByVal Printer As String, ByVal Anzahl As Integer, ByVal IstVk As Boolean) As Boolean
		Dim sqlUpdateStatement As StringBuilder = New StringBuilder
		Dim sqlConditionStatement As StringBuilder = New StringBuilder

		' Kriterien zusammensetzen
		If (Info.IsNullOrEmpty(Me.Artikelnummer)) Then
		Else
			Try
				sqlConditionStatement.AppendFormat("(Mandant = {0})", Me._man.Id.ToString)
				' Text values go through SqlStrings.ToSqlString, while numbers are formatted
				' directly into the SQL text.
				sqlConditionStatement.AppendFormat(" AND (Artikelnummer = {0})", SqlStrings.ToSqlString(Me.Artikelnummer))
				sqlUpdateStatement.Append("UPDATE ELBELORArtikel SET ")
				sqlUpdateStatement.AppendFormat("USER_StckLage = {0}", Me.AnzahlIEKartonProLage.ToString)
				sqlUpdateStatement.AppendFormat(", USER_Lagen = {0}", Me.AnzahlLagen.ToString)
				' Str formats decimals with a period regardless of culture, which the SQL text
				' needs. Column names do not follow the property names, e.g. USER_VPVKUmrechnung
				' receives the trade unit quantity.
				sqlUpdateStatement.AppendFormat(", USER_VPVKUmrechnung = {0}", Str(Me.MengeHandelseinheiten).ToString)
				sqlUpdateStatement.AppendFormat(", USER_HandelseinheitME = {0}", SqlStrings.ToSqlString(Me.MEHandelseinheit))
				sqlUpdateStatement.AppendFormat(", USER_MengeartHandelseinheit = {0}", Me.MengeartHandelseinheit.ToString)
				sqlUpdateStatement.AppendFormat(", USER_UmrechnungHandelseinheit = {0}", Str(Me._mengeHandelseinheitUmrechnung).ToString)
				sqlUpdateStatement.AppendFormat(", USER_UmrechnungPaletteVerbraucherVP = {0}", Str(Me.MengeVerbrauchereinheiten).ToString)
				sqlUpdateStatement.AppendFormat(", USER_VerbraucherEinheitME = {0}", SqlStrings.ToSqlString(Me.MEVerbrauchereinheit))
				' Kind -1 is stored as NULL rather than as a number.
				If (Me._mengeartVerbrauchereinheit = -1) Then
					sqlUpdateStatement.AppendFormat(", USER_MengeartVerbrauchereinheit = NULL", New Object() {})
				Else
					sqlUpdateStatement.AppendFormat(", USER_MengeartVerbrauchereinheit = {0}", Me._mengeartVerbrauchereinheit.ToString)
				End If
				sqlUpdateStatement.AppendFormat(", USER_UmrechnungVerbrauchereinheit = {0}", Str(Me._mengeVerbrauchereinheitUmrechnung).ToString)
				sqlUpdateStatement.AppendFormat(", USER_CUinVKME = {0}", Str(Me._mengeVerbrauchereinheitenJeHandelseinheit).ToString)

				' Standarddrucker?
				If (Printer = (New BasicFunctions()).StandarddruckerBezeichnung()) Then
					' Standarddrucker wird als null in die Stammdaten gespeichert
					Printer = Nothing
				End If
				' Only one of the two label column sets is written per call; the other keeps its
				' stored values.
				If Not IstVk Then
					sqlUpdateStatement.AppendFormat(", USER_PalettenetikettName = {0}", SqlStrings.ToSqlString(Bericht))
					sqlUpdateStatement.AppendFormat(", USER_PalettenetikettDrucker = {0}", SqlStrings.ToSqlString(Printer))
					sqlUpdateStatement.AppendFormat(", USER_PalettenetikettAnzahl = {0}", Anzahl.ToString)
				Else
					sqlUpdateStatement.AppendFormat(", USER_PalettenetikettNameVk = {0}", SqlStrings.ToSqlString(Bericht))
					sqlUpdateStatement.AppendFormat(", USER_PalettenetikettDruckerVk = {0}", SqlStrings.ToSqlString(Printer))
					sqlUpdateStatement.AppendFormat(", USER_PalettenetikettAnzahlVk = {0}", Anzahl.ToString)
				End If
				sqlUpdateStatement.AppendFormat(" WHERE {0}", sqlConditionStatement.ToString)

				' Errors from the statement are rethrown to the caller unchanged.
				Me._man.MainDevice.GenericConnection.ExecuteNonQuery(sqlUpdateStatement.ToString)

				Return True
			Catch ex As Exception
				Throw
			End Try
		End If
	End Function

End Class
