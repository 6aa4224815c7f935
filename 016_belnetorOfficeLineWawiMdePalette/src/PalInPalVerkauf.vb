' Turns a sales MDE document's pallet scans into pallet-in-pallet nesting, then forwards its
' positions into a new MDE document of a configured target kind. Initialize reads that target
' kind; Execute fixes a default storage location, walks the positions to nest collected pallets
' under an existing or new parent, and lets the pallet manager book and print inside one database
' transaction. Child-to-parent links recorded while nesting are written onto the copied positions.
' The Finally block always saves the protocol and the document status.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports BasicFunctions = belnetor.OfficeLine.Integration.BasicFunctions
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.Core.Tools


Public Class PalInPalVerkauf
  Inherits MdeBuildBaseCore

  ''' <summary>
  ''' Target MDE document kind, filled in Initialize and needed by getNewMdeBeleg, so Initialize
  ''' must run before Execute.
  ''' </summary>
  Private _zielMdeBelegKennzeichen As String
  ''' <summary>
  ''' Location given to collected pallets; stays 0 or less when neither the main goods-receipt
  ''' location nor any pallet position supplies one.
  ''' </summary>
  Private _lagerplatzID As Integer
  ''' <summary>
  ''' Each end position adds one to either counter; both go into the protocol.
  ''' </summary>
  Private _anzahlbuchungenOK As Integer
  Private _anzahlBuchungenFehlerhaft As Integer
  ''' <summary>
  ''' Maps a child pallet's ToString key to the parent it was nested into; the first parent recorded
  ''' for a key is kept.
  ''' </summary>
  Private _versandeinheitenVater As New Dictionary(Of String, IPalette)
#Region "Initialize"

  ''' <summary>
  ''' Exposes the base class's pallet manager as a public property.
  ''' </summary>
  Public ReadOnly Property PalettenManager As IPalettenManager
    Get
      Return MyBase.PalettenManager()
    End Get
  End Property

  Public Overrides Function Initialize(ByVal man As Mandant,
                                       ByVal belegjahr As Short,
                                       ByVal mdeBeleg As MdeBeleg,
                                       ByVal errors As ApplicationStateInfo,
                                       ByVal autoVerarbeiten As Boolean) As Boolean
    MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

    ' Reads the Command column of the abaMdeBelegarten row for this document's kind; its
    ' MdeBelegart parameter, with spaces removed, names the target kind.
    Dim mdeBelegParams = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten",
                                                                                "Kennzeichen = " & SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen)))
    _zielMdeBelegKennzeichen = ConversionHelper.ToString(Expression.GetParameter(mdeBelegParams, "MdeBelegart")).Replace(" ", "")
    Return True

  End Function

#End Region

#Region "Excecute"

  Public Overrides Sub Execute()
    Dim okay As Boolean = True
    Dim durchführungsart As String = "<n.v.>"

    Dim transStarted As Boolean = False

    Try
      ' Exit Sub inside Try still runs Finally, so a skipped document still gets a protocol entry
      ' and a status saved with okay still True.
      If Not MdeBelegarten.MdeBelegartIstVK(Man, MdeBeleg.MdeBelegKennzeichen) Then
        Exit Sub
      End If

      Dim kommissionierungsmodus As OnlineKommissionierungModus

      kommissionierungsmodus = MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen)
      If kommissionierungsmodus = OnlineKommissionierungModus.OK_inaktiv Then
        Exit Sub
      End If

      OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionen.Count))



      ' The location must be set before executePalInPal, which copies it onto pallets and decides
      ' from it whether end positions supply their own.
      initLagerplatzID()

      'Lagerbuchungen übergeben
      PalettenManager.IgnorePrepareLagerbuchung = True
      ' Nesting is prepared before the transaction opens; the manager's booking steps run inside
      ' it.
      executePalInPal()

      ' From here on, an exception rolls back through transStarted in the Catch.
      Man.MainDevice.GenericConnection.BeginTransaction()
      transStarted = True
      PalettenManager.ExecuteBeforeOL()

      PalettenManager.ExecuteAfterOL()

      PrintPalettenPrepare()



      If Errors.Count > 0 Then
        Errors.CopyTo(MdeBeleg.Errors)
      End If
      ' okay is True when there are no errors and, if processing is automatic, no warnings.
      okay = (Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0

      'Zielbelege erzeugen / fortsetzen und buchen
      If okay Then

        Dim newBeleg = getNewMdeBeleg()

        ' The new document links back to the source and receives every position except head, VEP
        ' error and VEP end lines.
        addSourceBelegToMdeBeleg(newBeleg)

        addPositionenToMdeBeleg(newBeleg)
        If Not newBeleg.Save(MdeEnum.MDE_SAVE_MODE.SM_OFFICE, False) Then
          newBeleg.Errors.CopyTo(MdeBeleg.Errors)
          okay = False
        End If

      End If

      If okay Then
        Man.MainDevice.GenericConnection.CommitTransaction()
      Else
        Man.MainDevice.GenericConnection.RollbackTransaction()
      End If
      ' Cleared so the Catch does not roll back a transaction that has already ended.
      transStarted = False
    Catch ex As Exception
      If transStarted Then Man.MainDevice.GenericConnection.RollbackTransaction()
      okay = False
      MdeBeleg.Errors.AppendError(25020, ex.Message)
    Finally
      ' Counters from executePalInPal and the error summary go into the protocol; the status
      ' follows okay.
      MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, _anzahlbuchungenOK,
                           _anzahlBuchungenFehlerhaft, 0, MdeBeleg.Belegdatum, 0, durchführungsart,
                           Errors.GetDescriptionSummary())
      MdeProtokoll.Save()
      UpdateBelegStatus(okay, 0, "")
      SaveBelegStatus()
      OnMeterRemove(New TaskMeterInitEventArgs("", MdeBeleg.MdePositionen.Count))

    End Try

  End Sub

  ''' <summary>
  ''' Attaches each collected pallet to the parent and records the link for synchronizeGescanntPal;
  ''' a missing parent does nothing.
  ''' </summary>
  Private Sub executeFortsetzen(ByVal vaterpalette As IPalette, ByVal childPaletten As PalettenCollectionBase)
    If vaterpalette Is Nothing Then Exit Sub
    For Each pal As IPalette In childPaletten
      PalettenManager.AddPalette2Palette(vaterpalette, pal)
      If _versandeinheitenVater.ContainsKey(pal.ToString()) = False Then
        _versandeinheitenVater.Add(pal.ToString(), vaterpalette)
      End If
    Next
  End Sub
  ''' <summary>
  ''' Creates a new parent for the current user at the current location, nests the collected pallets
  ''' and adds it to ZielPaletten.
  ''' </summary>
  Private Sub executeErzeugen(ByVal childPaletten As PalettenCollectionBase)
    Dim newPalete = PalettenManager.GetNewPalette("", 0)
    newPalete.HergestelltVonBenutzer = BasicFunctions.Mitarbeiternummer(Man, MdeBeleg.MdeErfasser)
    newPalete.LagerplatzID = _lagerplatzID
    executeFortsetzen(newPalete, childPaletten)
    ZielPaletten.Add(newPalete)

  End Sub

  ''' <summary>
  ''' Example with the mode active: pallet A, pallet B, then an end line without a pallet gives a
  ''' new parent holding A and B and one OK booking; when the end line names pallet P, A and B join
  ''' P's existing children under P.
  ''' </summary>
  Private Sub executePalInPal()
    Dim kommissionierungsmodus As OnlineKommissionierungModus
    kommissionierungsmodus = MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen)
    Dim puffer As Boolean = kommissionierungsmodus = OnlineKommissionierungModus.OK_Aktiv

    Dim fortsetzenPal As New PalettenCollectionBase(Man, Nothing, Errors)

    ' Decided once: when no location existed at the start, every end line with a parent pallet
    ' replaces the field with its own location for the following lines.
    Dim ganzePalettenLagerbuchung As Boolean = _lagerplatzID <= 0

    For Each mPos In MdeBeleg.MdePositionen

      Select Case mPos.lPosType

        Case MdeEnum.aoMdePositionsTypen.POS_VEP_ERROR
          ' A VEP error line turns collection on even when the mode is not active, until the next
          ' end line.
          puffer = True
        Case MdeEnum.aoMdePositionsTypen.POS_VEP_END

          ' Only the first reference and its first pallet are read, so an end line needs at least
          ' one reference; no pallet there means a new parent is created.
          If DirectCast(mPos, MdeBelegPosition).MdePosReferenzen.Item(0).MdePosRefPaletten.Count = 0 Then
            'Direktumbuchung
            executeErzeugen(fortsetzenPal)
            _anzahlbuchungenOK += 1
          Else
            Dim vaterpal As Palette

            vaterpal = CType(PalettenManager.GetPaletteStamm(DirectCast(mPos, MdeBelegPosition).MdePosReferenzen.Item(0).MdePosRefPaletten.Item(0).Versandeinheit, DirectCast(mPos, MdeBelegPosition).MdePosReferenzen.Item(0).MdePosRefPaletten.Item(0).Belegjahr), Palette)
            'Untergeordnete Paletten behandeln
            If vaterpal Is Nothing Then
              Errors.AppendError(25020, "Palette " & ConversionHelper.ToString(DirectCast(mPos, MdeBelegPosition).MdePosReferenzen.Item(0).MdePosRefPaletten.Item(0).Versandeinheit) & " nicht gefunden.")
              _anzahlBuchungenFehlerhaft += 1
            Else
            ' Existing children are prepared for an IU rebooking to the current location and
            ' merged into the collection, so the parent keeps old and new pallets; the ToString
            ' key check prevents duplicates.
            For i As Integer = vaterpal.ChildPaletten.Count - 1 To 0 Step -1
              Dim childPal As Palette = vaterpal.ChildPaletten.Item(i)
              PalettenManager.PreparePaletteUmbuchung(childPal, _lagerplatzID, "IU", "")
              If Not fortsetzenPal.Contains(childPal.ToString) Then fortsetzenPal.Add(childPal)
            Next

            If ganzePalettenLagerbuchung Then _lagerplatzID = DirectCast(mPos, MdeBelegPosition).LagerplatzID

            vaterpal.LagerplatzID = _lagerplatzID
            executeFortsetzen(vaterpal, fortsetzenPal)
            _anzahlbuchungenOK += 1
            End If
          End If

          ' A fresh collection and the mode-based flag start the next group of scans.
          fortsetzenPal = New PalettenCollectionBase(Man, Nothing, Errors)
          puffer = kommissionierungsmodus = OnlineKommissionierungModus.OK_Aktiv
        Case MdeEnum.aoMdePositionsTypen.POS_PALETTE

          If puffer Then
            'Nach Gescannter Palettennummer also Versandeinheit suchen (Vorgang aus ObjektReferenzenPositionsVerarbeitung heraus kopieren)
            For Each pr As MdePositionReferenz In DirectCast(mPos, MdeBelegPosition).MdePosReferenzen
              For Each prp As MdePositionRefPal In pr.MdePosRefPaletten
                ' Found pallets get their quantity reset, are marked not in stock and take the
                ' current location; unknown numbers are skipped without an error.
                Dim ph As IPalette = PalettenManager.GetPaletteStamm(prp.Versandeinheit, prp.Belegjahr)
                If Not ph Is Nothing Then
                  ph.ResetMenge()
                  ph.IstInBestand = False
                  ph.LagerplatzID = _lagerplatzID
                  If Not fortsetzenPal.Contains(ph.ToString) Then fortsetzenPal.Add(ph)
                End If
              Next
            Next
          End If


      End Select

    Next
  End Sub

  Private Sub addPositionenToMdeBeleg(ByVal mdeBelegDest As MdeBeleg)

    For Each mPosOriginal In MdeBeleg.MdePositionen
      Select Case mPosOriginal.lPosType
        Case MdeEnum.aoMdePositionsTypen.POS_HEAD
          'Erzeugt die Position am Kopf
        Case MdeEnum.aoMdePositionsTypen.POS_VEP_ERROR
          'wird nicht übertragen
        Case MdeEnum.aoMdePositionsTypen.POS_VEP_END
          'wird nicht übertragen
        Case Else
          ' Copies each remaining position, then stamps it with its pallets' parent data.
          Dim mPos = mdeBelegDest.addPosition()
          mPos.CopyValues(mPosOriginal, True, True)
          synchronizeGescanntPal(mPos)
      End Select
    Next
  End Sub

  Private Sub synchronizeGescanntPal(ByVal mdePosNew As MdeBelegPosition)

    For Each pr As MdePositionReferenz In mdePosNew.MdePosReferenzen
      For Each prp As MdePositionRefPal In pr.MdePosRefPaletten
        Try
          ' Item throws when the reference's ToString key was never recorded; the empty Catch
          ' skips that reference, so its scanned values stay unchanged.
          Dim parent = _versandeinheitenVater.Item(prp.ToString)
          If parent Is Nothing Then Continue For
          prp.GescanntMitVersandeinheit = parent.Versandeinheit
          prp.GescanntMitBelegJahr = parent.Belegjahr
          ' Parent.Parent is the position holding this reference; it takes the parent pallet's
          ' location.
          prp.Parent.Parent.LagerplatzID = parent.LagerplatzID
        Catch ex As Exception
        End Try
      Next
    Next
  End Sub

  Private Function getNewMdeBeleg() As MdeBeleg
    Dim mdeBel As New MdeBeleg
    ' Initialize is called again after CopyValues, so the target kind and year are the last values
    ' applied.
    mdeBel.Initialize(Man, MdeBeleg.Belegjahr, _zielMdeBelegKennzeichen)
    mdeBel.CopyValues(MdeBeleg, False, True)
    mdeBel.Initialize(Man, MdeBeleg.Belegjahr, _zielMdeBelegKennzeichen)
    Return mdeBel
  End Function


  Private Sub initLagerplatzID()

    Dim lagerfunctions As New LagerFunctions(Man, MdeBeleg.Belegdatum, MdeBeleg.Belegjahr)

    ' Falls back to the first pallet position's location when the main goods-receipt location is 0
    ' or less.
    _lagerplatzID = lagerfunctions.HauptWareneingangsLagerplatz()
    If _lagerplatzID > 0 Then Exit Sub

    For Each mPos In MdeBeleg.MdePositionen
      If DirectCast(mPos, MdeBelegPosition).lPosType <> MdeEnum.aoMdePositionsTypen.POS_PALETTE Then Continue For
      _lagerplatzID = DirectCast(mPos, MdeBelegPosition).LagerplatzID
      Exit Sub
    Next
  End Sub


#End Region

#Region "help"
  Private Sub addSourceBelegToMdeBeleg(ByVal mdeBel As MdeBeleg)

    Dim eigenschaft As MdeObjektEigenschaft
    ' Stores the source document, machine and session IDs as properties of the new document.
    eigenschaft = mdeBel.Eigenschaften.AddItem("SourceMdeBelID")
    eigenschaft.Wert = MdeBeleg.MdeBelID.ToString
    eigenschaft = mdeBel.Eigenschaften.AddItem("SourceMachineID")
    eigenschaft.Wert = MdeBeleg.MachineID.ToString
    eigenschaft = mdeBel.Eigenschaften.AddItem("SourceSessionID")
    eigenschaft.Wert = MdeBeleg.SessionId.ToString

  End Sub

#End Region


End Class
