' Processes one MDE document that nests pallets on a father pallet, detaches them, or continues
' nesting, choosing the action from the pal-in-pal mode read in Initialize. Initialize also
' replaces MdeBeleg with the helper's prepared document with its pallets loaded, so Execute must
' run after it. The mode routines change pallets through the shared PalettenManager and count
' bookings in _anzahlbuchungenOK. PalettenManager's before and after steps then run inside one
' transaction, which is committed or rolled back by the error and warning rule. Target pallets
' gathered in ZielPaletten feed PrintPalettenPrepare, and the protocol entry and document status
' are saved on every path.
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports BasicFunctions = belnetor.OfficeLine.Integration.BasicFunctions
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Pps
Imports Renlarex.Core

Public Class PalInPalBuilder
  Inherits MdeBuildBaseCore

  ''' <summary>
  ''' Set in Initialize from the document's type; Execute branches on it to pick one routine.
  ''' </summary>
  Private verarbeitenMode As MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG

  ''' <summary>
  ''' Counts bookings made by the mode routines; Execute's Finally block writes it to the protocol.
  ''' </summary>
  Private _anzahlbuchungenOK As Integer = 0
  Private _anzahlBuchungenFehlerhaft As Integer = 0

  ''' <summary>
  ''' Exposes the base class's pallet manager; every pallet change in this class goes through it.
  ''' </summary>
  Public ReadOnly Property PalettenManager As IPalettenManager
    Get
      Return MyBase.PalettenManager
    End Get
  End Property

  Public Sub New()
    MyBase.New()
  End Sub

  Public Overrides Function Initialize(ByVal man As Mandant, belegjahr As Short, belegMde As MdeBeleg, ByVal errors As ApplicationStateInfo, autoVerarbeitung As Boolean) As Boolean
    Dim result As Boolean = MyBase.Initialize(man, belegjahr, belegMde, errors, autoVerarbeitung)

    Dim belegart = Renlarex.Core.Tools.ConversionHelper.ToString(CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", $"Kennzeichen = {Renlarex.Core.Tools.SqlStrings.ToSqlString(belegMde.MdeBelegKennzeichen)}"))
    ' The pal-in-pal effect configured for this document code decides which execute routine runs.
    verarbeitenMode = MdeBelegarten.MdeBelegartPalInPalWirkung(man, belegMde.MdeBelegKennzeichen)

    ' The helper prepares the document and loads its pallets; MdeBeleg is replaced by that
    ' prepared document, so later steps work on it and not on the passed belegMde.
    Dim belegHelper As New MdeBelegHelper
    belegHelper.Initialize(man, belegMde, AutoVerarbeiten)
    belegHelper.InitializePaletten()

    MdeBeleg = belegHelper.VorbereiteterMdeBeleg

    ' The base result is returned unchanged; the helper's setup does not affect it.
    Return result
  End Function

  Public Overrides Sub Execute()

    Dim success = True
    Dim pruefadresse As String = "<n.v.>"
    Dim transactionStarted As Boolean = False

    Try

      ' The meter is sized by the position count; each mode routine advances it once per position.
      OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionen.Count))

      ' The mode routines run before the transaction is opened; only the PalettenManager steps
      ' below run inside it.
      If verarbeitenMode = MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG.PAL_IN_PAL_PALETTEN_NEU_ERZEUGEN Then
        executeErzeugen()
      ElseIf verarbeitenMode = MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG.PAL_IN_PAL_PALETTE_VON_PALETTE_ENTFERNEN_VATER Then
        executeEntfernenVater()
      ElseIf verarbeitenMode = MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG.PAL_IN_PAL_PALETTE_VON_PALETTE_ENTFERNEN_KINDER Then
        executeEntfernenKinder()
      ElseIf verarbeitenMode = MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG.PAL_IN_PAL_PALETTEN_FORTSETZEN Then
        ' Continuing needs an online-picking mode; Undefiniert throws, and the Catch block records
        ' it before any transaction exists.
        If MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.Undefiniert Then
          Throw New OfficeLineException(25020, "Bitte die Option 'OnlineKommissionierungModus' für diese MDE-Belegart konfigurieren!")
        End If

        executeForsetzen()
      ElseIf verarbeitenMode = MdeEnum.MDE_MODES_PAL_IN_PAL_WIRKUNG.PAL_IN_PAL_PALETTE_ENTNEHMEN Then
        ' nicht implementiert !!!
      End If

      ' transactionStarted lets the Catch block roll back only when a transaction was actually
      ' opened.
      CType(Man.MainDevice, GenericDevice).GenericConnection.BeginTransaction()
      transactionStarted = True

      PalettenManager.ExecuteBeforeOL()
      PalettenManager.ExecuteAfterOL()

      ' Manager errors are copied into Errors and skip print preparation; print is prepared only
      ' when the manager reported none.
      If PalettenManager.Errors.Count > 0 Then
        PalettenManager.Errors.CopyTo(Errors)
      Else
        PrintPalettenPrepare()
      End If

      ' Errors are mirrored onto the document so they stay visible on MdeBeleg.
      If Errors.Count > 0 Then
        Errors.CopyTo(MdeBeleg.Errors)
      End If

      ' Success needs no errors and, in automatic processing, no warnings.
      ' For example, AutoVerarbeiten False with 0 errors and 2 warnings still commits.
      success = (Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0

      If success Then
        CType(Man.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
      Else
        CType(Man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
      End If

      ' Reset so the Catch block does not roll back a transaction that was already committed or
      ' rolled back.
      transactionStarted = False

    Catch ex As Exception
      If transactionStarted Then
        CType(Man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
      End If
      success = False
      ' The exception message is stored on the document under code 25020.
      MdeBeleg.Errors.AppendError(25020, ex.Message)
    Finally
      ' Runs on every path, including exceptions: logs the counters and error summary, updates the
      ' status, and calls SollbelegUpdate only after success.
      MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, _anzahlbuchungenOK, _anzahlBuchungenFehlerhaft, 0, MdeBeleg.Belegdatum, 0, pruefadresse, Errors.GetDescriptionSummary)
      MdeProtokoll.Save()

      UpdateBelegStatus(success, 0, "")

      If success Then
        SollbelegUpdate()
      End If

      SaveBelegStatus()
      OnMeterRemove(New TaskMeterInitEventArgs("", MdeBeleg.MdePositionen.Count))
    End Try

  End Sub

  ''' <summary>
  ''' Each MDE_REF_PAL position adds its referenced pallets to a list once each; the next
  ''' MDE_REF_PAL_IN_PAL position puts every listed pallet onto its father and clears the list.
  ''' Example: PAL(A), PAL(B, A), PAL_IN_PAL(V) adds A and B to V with two bookings. Pallets listed
  ''' after the last pal-in-pal position are not assigned to any father.
  ''' </summary>
  Private Sub executeForsetzen()

    Dim palCol As New List(Of IPalette)

    For Each pos In MdeBeleg.MdePositionen
      Select Case pos.lPosType
        Case MdeEnum.aoMdePositionsTypen.MDE_REF_PAL
          For Each posRef In pos.MdePosReferenzen
            For Each rp In posRef.MdePosRefPaletten
              If Not palCol.Contains(rp.Palette) Then
                palCol.Add(rp.Palette)
              End If
            Next
            UpdatePosReferenzStatus(True, posRef, 0, "", 0)
          Next
        Case MdeEnum.aoMdePositionsTypen.MDE_REF_PAL_IN_PAL
          ' Only the first pallet of the first reference counts; with none, rp stays Nothing and
          ' getVaterPalette creates a new father.
          Dim rp As MdePositionRefPal = Nothing
          If pos.MdePosReferenzen.Count > 0 Then
            If pos.MdePosReferenzen(0).MdePosRefPaletten.Count > 0 Then
              rp = CType(pos.MdePosReferenzen(0).MdePosRefPaletten(0), MdePositionRefPal)
            End If
          End If

          Dim vaterPal As IPalette = CType(getVaterPalette(rp), IPalette)
          ' A father with no storage place takes the place of the first gathered pallet; with none
          ' gathered, it keeps its value.
          If Not vaterPal.LagerplatzID > 0 AndAlso palCol.Count > 0 Then
            vaterPal.LagerplatzID = palCol(0).LagerplatzID
          End If

          For Each p In palCol
            PalettenManager.AddPalette2Palette(vaterPal, p)
            ' One booking per child pallet moved.
            _anzahlbuchungenOK += 1
          Next

          ' The CollectionKey check keeps a father referenced by several positions from being
          ' added twice.
          If Not ZielPaletten.Contains(vaterPal.CollectionKey) Then
            ZielPaletten.Add(vaterPal)
          End If

          ' Cleared so the next father only receives pallets listed after this position.
          palCol.Clear()
      End Select
      OnMeterUpdate(New TaskMeterUpdateEventArgs)
    Next

  End Sub

  ''' <summary>
  ''' Creates one new pallet and nests every referenced pallet on it, counting one booking per
  ''' reference, not per pallet.
  ''' </summary>
  Private Sub executeErzeugen()

    Dim newPal = PalettenManager.GetNewPalette("", 0)

    newPal.HergestelltVonBenutzer = BasicFunctions.Mitarbeiternummer(Man, MdeBeleg.MdeErfasser)

    If MdeBeleg.LadungstraegerContainer IsNot Nothing Then
      ' Only the first load carrier of the LT_Verursacher_KD_UaP kind is set on the new pallet;
      ' with none, no load carrier is set.
      If MdeBeleg.LadungstraegerContainer.GetLadungstraegerCol(Man, PalettenEnum.AbfLadungstraegerVerursacher.LT_Verursacher_KD_UaP).Count > 0 Then

        Dim kennzeichen = MdeBeleg.LadungstraegerContainer.GetLadungstraegerCol(Man, PalettenEnum.AbfLadungstraegerVerursacher.LT_Verursacher_KD_UaP)(0).Kennzeichen

        Dim palProvider As IPalettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider
        palProvider.SetLadungstraeger(Man, newPal, kennzeichen)
        palProvider = Nothing

      End If
    End If

    ' The storage place comes from the first position; with no positions this index throws, and
    ' Execute's Catch records the error.
    newPal.LagerplatzID = MdeBeleg.MdePositionen(0).LagerplatzID

    For Each pos In MdeBeleg.MdePositionen
      For Each posRef In pos.MdePosReferenzen
        For Each palAktuelles In posRef.MdePosRefPaletten
          PalettenManager.AddPalette2Palette(newPal, palAktuelles.Palette)
        Next
        _anzahlbuchungenOK += 1
        UpdatePosReferenzStatus(True, posRef, 0, "", 0)
      Next
      OnMeterUpdate(New TaskMeterUpdateEventArgs)
    Next

    ' The new pallet becomes the print target.
    ZielPaletten.Add(newPal)

  End Sub

  ''' <summary>
  ''' Detaches each referenced pallet from its father; booking and reference status are updated per
  ''' pallet, so a reference with three pallets counts three bookings.
  ''' </summary>
  Private Sub executeEntfernenVater()

    For Each pos In MdeBeleg.MdePositionen
      For Each posRef In pos.MdePosReferenzen
        For Each item In posRef.MdePosRefPaletten
          PalettenManager.RemovePaletteFromVater(item.Palette)
          _anzahlbuchungenOK += 1
          UpdatePosReferenzStatus(True, posRef, 0, "", 0)
        Next
      Next
      OnMeterUpdate(New TaskMeterUpdateEventArgs)
    Next

  End Sub

  ''' <summary>
  ''' Loads the master pallet for each reference and detaches all its children, keeping the
  ''' referenced pallet itself; one booking per referenced pallet regardless of child count.
  ''' </summary>
  Private Sub executeEntfernenKinder()

    For Each pos In MdeBeleg.MdePositionen
      For Each posRef In pos.MdePosReferenzen
        For Each item In posRef.MdePosRefPaletten
          Dim pal = PalettenManager.GetPaletteStamm(item.Versandeinheit, item.Belegjahr)
          ' Runs backwards because removing a child may shrink ChildPaletten, and forward indexing
          ' would then skip entries.
          For i = pal.ChildPaletten.Count - 1 To 0 Step -1
            Dim childPal = pal.ChildPaletten(i)
            PalettenManager.RemovePaletteFromVater(childPal)
          Next
          _anzahlbuchungenOK += 1
          UpdatePosReferenzStatus(True, posRef, 0, "", 0)
        Next
      Next
      OnMeterUpdate(New TaskMeterUpdateEventArgs)
    Next

  End Sub

  ''' <summary>
  ''' Returns a new pallet when there is no reference or its Versandeinheit is empty, otherwise the
  ''' referenced pallet.
  ''' </summary>
  Private Function getVaterPalette(ByVal mdePosRefPal As MdePositionRefPal)
    If mdePosRefPal Is Nothing OrElse String.IsNullOrEmpty(mdePosRefPal.Versandeinheit) Then
      Return PalettenManager.GetNewPalette("", 0)
    Else
      Return mdePosRefPal.Palette
    End If
  End Function

End Class
