' Performs online picking for an MDE document by packing pallets into target pallets
' (pallet-in-pallet) or moving them as shipping units to a target storage place. Initialize swaps
' in the prepared document from the helper and loads its pallets. Execute checks the document
' type's online-picking mode, runs Garritix list ListId_20 and builds the pallet moves in
' ExecutePalInPal. It then books them through PalettenManager inside a transaction, together with
' production-order reservations and print preparation, running lists ListId_21 before and
' ListId_22 after the commit. PreparePalette either moves a whole source pallet or splits off the
' picked quantity, collecting the pallets in _allPaletten and ZielPaletten; ExecutePalInPal
' records source pallets in QuellPaletten for the later booking and reservation steps.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Wawi.MDE.BusinessLogic


''' <summary>
''' Die Klasse übernimmt die Ausführung des Aufbaus Paletten in Paletten sowie Paletten als Versandeinheit zuweisen
''' </summary>
''' <remarks></remarks>
Public Class PalInPalOnlineKomm
    Inherits MdeBuildBaseCore
    ''' <summary>
    ''' Counts target pallets set up by Teilmenge positions; reset to 0 when the run is rolled back,
    ''' so the protocol then reports no successful bookings.
    ''' </summary>
    Private _anzahlbuchungenOk As Integer
    Private _anzahlBuchungenFehlerhaft As Integer

    ' Collection aller Paletten (die bei der Verarbeitung wieder als Quellpaletten erscheinen könnten)
    Private _allPaletten As PalettenCollectionBase

#Region "Public Routinen"
    Public Sub New()

    End Sub

    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        ' Errors of an earlier run are cleared before the base initialisation, so the document's
        ' error list only reflects this run.
        mdeBeleg.Errors.Clear()
        Dim result As Boolean = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        ' Aktuell gewählten Beleg als vorbereiteten Beleg übernehmen
        Me.MdeBeleg = MyBase.MdeBelegHelper.VorbereiteterMdeBeleg

        ' Paletten bereitstellen
        MyBase.MdeBelegHelper.InitializePaletten()

        Return result
    End Function


    Public Overrides Sub Execute()
        Dim exitFunc As Boolean = False
        Dim protokollMeldung As String = "<n.v.>"
        Dim transactionStarted As Boolean = False
        Try

            ' Prüfen, ob die Belegart eine Online-Kommissionierung vorsieht
            If MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.Keiner Then
                Exit Sub
            End If

            OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionen.Count))
            ' Recreated on every Execute, so pallets collected in an earlier run are not carried
            ' over.
            _allPaletten = New PalettenCollectionBase(MyBase.Man, Nothing, Errors)

            If exitFunc = False Then
                ' Scripting aktivieren
                Dim garritixContextMdeBuildEngine As New GarritixContextMdeBuildEngine(Me, Errors)
                Me.Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.ListId_20), garritixContextMdeBuildEngine)
                ' A cancel from ListId_20 does not stop ExecutePalInPal below; it skips ListId_21
                ' and leads to a rollback instead of a commit.
                If garritixContextMdeBuildEngine.Cancel Then
                    exitFunc = True
                End If
            End If

            ' Runs before the transaction is opened, in line with PreparePalette's note that it
            ' must not be called within a booking routine; ExecuteBeforeOL and ExecuteAfterOL then
            ' run inside the transaction.
            ExecutePalInPal()

            ' Bereits hier ziehen wir die gesamte Verarbeitung exklusiv an uns
            Man.MainDevice.GenericConnection.BeginTransaction()
            transactionStarted = True

            If PalettenManager.ExecuteBeforeOL = False Then
                ' A failing step throws, so the Catch block rolls back and adds the manager's
                ' error summary to Errors.
                Throw New OfficeLineException(25020, PalettenManager.Errors.GetDescriptionSummary)
            End If

            ' Lagerbuchung ausführen.
            If PalettenManager.ExecuteAfterOL = False Then
                Throw New OfficeLineException(25020, PalettenManager.Errors.GetDescriptionSummary)
            End If

            ' Palettenpositionen für die ProdAufträge reservieren
            ReservierungHelper.ReservierePalettenForProdAuftrag(Man, MdeBeleg, QuellPaletten, _allPaletten, Errors)

            PrintPalettenPrepare()

            If exitFunc = False Then
                'scripting aktivieren
                Dim garritixContextMdeBuildEngine As New GarritixContextMdeBuildEngine(Me, Errors)
                Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.ListId_21), garritixContextMdeBuildEngine)
                If garritixContextMdeBuildEngine.Cancel Then
                    exitFunc = True
                End If
            End If


            ' Any error collected so far, including ones from the scripts or the reservation,
            ' turns the run into a rollback.
            If exitFunc = False Then exitFunc = Errors.NumberOfErrors > 0

            If exitFunc AndAlso _anzahlbuchungenOk > 0 Then
                _anzahlbuchungenOk = 0
            End If

            If exitFunc = False Then
                Man.MainDevice.GenericConnection.CommitTransaction()
            Else
                Man.MainDevice.GenericConnection.RollbackTransaction()
            End If
            ' Cleared after commit or rollback, so an exception from ListId_22 does not try to
            ' roll back a transaction that is already finished.
            transactionStarted = False

            If exitFunc = False Then
                'scripting aktivieren
                Dim garritixContextMdeBuildEngine As New GarritixContextMdeBuildEngine(Me, Errors)
                ' ListId_22 runs only after a successful commit; its cancel only changes the
                ' status written in Finally.
                Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.ListId_22), garritixContextMdeBuildEngine)
                If garritixContextMdeBuildEngine.Cancel Then
                    exitFunc = True
                End If
            End If

        Catch ex As Exception
            If transactionStarted Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                _anzahlbuchungenOk = 0
            End If
            exitFunc = True
            ' The error goes to Errors; Finally copies Errors into MdeBeleg.Errors.
            Errors.AppendError(25020, ex.Message)
        Finally

            If Errors.Count > 0 Then
                Errors.CopyTo(MdeBeleg.Errors)
            End If

            ' The protocol gets the count of successful target pallets, which is 0 after any
            ' rollback.
            MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, _anzahlbuchungenOk, _anzahlBuchungenFehlerhaft, 0, MdeBeleg.Belegdatum, 0, protokollMeldung, Errors.GetDescriptionSummary)
            MdeProtokoll.Save()
            ' The OK status passed on is the inverse of exitFunc.
            UpdateMdeBelegStatus(Not exitFunc)
            OnMeterRemove(New TaskMeterInitEventArgs(String.Empty, MdeBeleg.MdePositionen.Count))
        End Try
    End Sub

#End Region

#Region "private subs/functions"

    ''' <summary>
    ''' Prepare palette for Lagerbuchung
    ''' Should not be called within a Buchung routine
    ''' </summary>
    ''' <param name="mdePosRefPal">MdePositionRefPal object</param>
    ''' <param name="ziellagerplatzId">Ziellagerplatz</param>
    ''' <returns>palette as a new object (one with the total quantity) or existing object (resp. the resulting palette if splitted)</returns>
    Private Function PreparePalette(ByVal mdePosRefPal As MdePositionRefPal, ByVal ziellagerplatzId As Integer) As Palette
        ' Komplette Palette übernehmen
        If mdePosRefPal.MengeBasis = mdePosRefPal.PalettePosition.MengeBasis Then
            ' Reached when the referenced quantity equals the whole pallet position, e.g. 40 of 40
            ' units: the complete parent pallet is moved instead of split.
            Dim neuePalette As Palette

            ' Die alte Palette zur Liste dazu nehmen
            If _allPaletten.Contains(mdePosRefPal.PalettePosition.ParentPalette) = False Then
                _allPaletten.Add(mdePosRefPal.PalettePosition.ParentPalette)
            End If

            ' Source NVE, year and StID are only filled when empty, so a pallet that was already
            ' moved keeps the shipping unit it first came from.
            If String.IsNullOrEmpty(CType(mdePosRefPal.PalettePosition, RVB.Paletten.PalettePosition).SourceNVE) Then
                CType(mdePosRefPal.PalettePosition, RVB.Paletten.PalettePosition).SourceNVE = mdePosRefPal.PalettePosition.Versandeinheit
                CType(mdePosRefPal.PalettePosition, RVB.Paletten.PalettePosition).SourceBelegJahr = mdePosRefPal.PalettePosition.Belegjahr
                CType(mdePosRefPal.PalettePosition, RVB.Paletten.PalettePosition).SourceStID = mdePosRefPal.PalettePosition.StID
            End If

            'Umbuchen
            PalettenManager.MovePalette(mdePosRefPal.PalettePosition.ParentPalette, ziellagerplatzId, "Umbuchung Online-Kommissionierung", True, 0)

            ' The moved pallet itself is returned; only the split branch below produces a
            ' different pallet.
            neuePalette = mdePosRefPal.PalettePosition.ParentPalette

            Return neuePalette
        Else
            ' Palette splitten
            Try
                ' The destination pallet is reset before each split, so no destination set by an
                ' earlier call is reused.
                PalettenManager.KommBelegManager.SetDestinationPalette(Nothing)

                Dim lagerpos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
                lagerpos = mdePosRefPal.Parent.ToLagerPos
                ' The stock position is built from the referencing position, but its place handle
                ' is replaced by the origin place of the position's parent, so the split takes
                ' stock from where it was picked.
                lagerpos.PlatzHandle = mdePosRefPal.Parent.Parent.HerkunftsLPKennung

                Dim rueckgabePalPos As PalettePosition = PalettenManager.KommBelegManager.SplitPalette(mdePosRefPal.PalettePosition, lagerpos, ziellagerplatzId, False)
                ' Nothing means the split failed; the manager's error summary is thrown and, since
                ' the Catch below rethrows, reaches the Catch in Execute.
                If rueckgabePalPos Is Nothing Then
                    Throw New OfficeLineException(25020, PalettenManager.Errors.GetDescriptionSummary)
                Else
                    'Herkunfts-Paletteninformation als Benutzerdefinierte Eigenschaft mitgeben
                    rueckgabePalPos.ParentPalette.GarritixProperties.StringValues("abaMdePosRefPalette") = mdePosRefPal.ToPalettenString()

                End If

                ' Same rule as for whole pallets: the first origin recorded on the position is
                ' kept.
                If String.IsNullOrEmpty(rueckgabePalPos.SourceNVE) Then
                    rueckgabePalPos.SourceNVE = rueckgabePalPos.Versandeinheit
                    rueckgabePalPos.SourceBelegJahr = rueckgabePalPos.Belegjahr
                    rueckgabePalPos.SourceStID = rueckgabePalPos.StID
                End If

                'für Benutzer zurücksetzen, dies ist dann der Entnehmende Benutzer
                rueckgabePalPos.ParentPalette.HergestelltVonBenutzer = belnetor.OfficeLine.Integration.BasicFunctions.Mitarbeiternummer(Man, MdeBeleg.MdeErfasser)

                ' Palette der ZielPalettenliste zuweisen
                If String.IsNullOrEmpty(rueckgabePalPos.Versandeinheit) Then
                    ' A split pallet without a shipping unit is added without a duplicate check;
                    ' one with a shipping unit is added only if its CollectionKey is not yet
                    ' listed.
                    ZielPaletten.Add(rueckgabePalPos.ParentPalette)
                Else

                    ' Ziel-Palette zur Liste der Paletten hinzufügen
                    If Not ZielPaletten Is Nothing AndAlso Not ZielPaletten.Contains(rueckgabePalPos.ParentPalette.CollectionKey) Then
                        ZielPaletten.Add(rueckgabePalPos.ParentPalette)
                    End If
                End If

                ' Die Palette in die Collection aller Paletten aufnehmen
                If _allPaletten.Contains(rueckgabePalPos.ParentPalette) = False Then
                    _allPaletten.Add(rueckgabePalPos.ParentPalette)
                End If

                Return rueckgabePalPos.ParentPalette
            Catch ex As Exception
                Throw
            End Try
        End If
    End Function

    ''' <summary>
    ''' Positions are walked from last to first, so a Teilmenge position is met before the positions
    ''' listed above it and sets the target pallet and place they are packed into. Example in
    ''' packing mode with [0 pallet A, 1 pallet B, 2 Teilmenge at place 7]: i = 2 sets up the target
    ''' at place 7, then B and A are moved to 7 and added to it.
    ''' </summary>
    Private Sub ExecutePalInPal()
        ' Starts as the document type's default; an INFO position switches it on for the positions
        ' before it, and each Teilmenge resets it to the default.
        Dim istEinpackModus As Boolean = MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.Einpacken
        Dim zielPalette As Palette = Nothing
        ' Stays 0 until a Teilmenge is met, so pallet positions after the last Teilmenge in the
        ' list are prepared with storage place 0.
        Dim ziellagerplatzId As Integer = 0

        'Positionen werden rückwärts durchlaufen
        For i As Integer = MdeBeleg.MdePositionen.Count - 1 To 0 Step -1
            Select Case MdeBeleg.MdePositionen(i).lPosType
                Case MdeEnum.aoMdePositionsTypen.aoMdePositionsTypenINFO
                    ' Ein Info-Typ schaltet den Einpack-Modus ein
                    istEinpackModus = True
                Case MdeEnum.aoMdePositionsTypen.aoMdePositionsTypen_Teilmenge
                    'neue Zielpalette für eine Teilmenge erzeugen
                    ziellagerplatzId = MdeBeleg.MdePositionen(i).LagerplatzID
                    zielPalette = Nothing

                    'Bei einem Produktionslager wird keine Zielpalette erzeugt
                    If MdeBasicFunctions.IstProduktionslager(Man, MdeBeleg.MdePositionen(i).LagerplatzID) Then
                        ' Here zielPalette stays Nothing but ziellagerplatzId keeps the production
                        ' place, and the packing mode is not reset, so the following pallets are
                        ' moved there without being packed into a target.
                        Continue For
                    End If

                    ' Only the first reference of the Teilmenge is read; the index throws if the
                    ' position has none, and the Catch in Execute records that as an error.
                    If MdeBeleg.MdePositionen(i).MdePosReferenzen(0).MdePosRefPaletten.Count = 0 Then
                        'wenn es keine Referenz gibt, dann muss eine Palette erstellt werden
                        zielPalette = PalettenManager.GetNewPalette("", 0, 0)
                    Else
                        ' An existing target pallet is loaded by shipping unit and year, and each
                        ' of its child pallets is added again after its move to the Teilmenge's
                        ' storage place has been prepared.
                        zielPalette = PalettenManager.GetPaletteStamm(MdeBeleg.MdePositionen(i).MdePosReferenzen(0).MdePosRefPaletten(0).Versandeinheit, MdeBeleg.MdePositionen(i).MdePosReferenzen(0).MdePosRefPaletten(0).Belegjahr)
                        For ii As Integer = zielPalette.ChildPaletten.Count - 1 To 0 Step -1
                            Dim childPalette As Palette = zielPalette.ChildPaletten(ii)
                            PalettenManager.PreparePaletteUmbuchung(childPalette, MdeBeleg.MdePositionen(i).LagerplatzID, "IU", "")
                            'Unterdrückt das verschieben bei der Palette. Zum Verschieben von Chargen wird die Lagerbuchung auch ohne fixe Menge verwendet.
                            'Würde also bei der Übergabe nochmals den Lagerbestand verschieben.
                            PalettenManager.IgnorePrepareLagerbuchung = True
                            PalettenManager.AddPalette2Palette(zielPalette, childPalette)
                            PalettenManager.IgnorePrepareLagerbuchung = False
                        Next
                    End If
                    zielPalette.LagerplatzID = ziellagerplatzId
                    _anzahlbuchungenOk += 1

                    ' Zielpalette der ZielPalettenliste zuweisen
                    If ZielPaletten.Contains(zielPalette.CollectionKey) = False Then
                        ZielPaletten.Add(zielPalette)
                    End If

                    istEinpackModus = MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.Einpacken

                Case MdeEnum.aoMdePositionsTypen.aoMdePositionsTypen
                    'Nur im Einpack-Modus vorhandene Paletten berücksichtigen
                    If Not istEinpackModus Then
                        Continue For
                    End If

                    For Each mdePosRef As MdePositionReferenz In MdeBeleg.MdePositionen(i).MdePosReferenzen
                        For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
                            ' With a target pallet present, its storage place overrides the last
                            ' place seen.
                            If zielPalette IsNot Nothing Then
                                ziellagerplatzId = zielPalette.LagerplatzID
                            End If
                            Dim quellpalette As Palette = PreparePalette(mdePosRefPal, ziellagerplatzId)

                            If zielPalette IsNot Nothing Then
                                PalettenManager.AddPalette2Palette(zielPalette, quellpalette)
                            End If

                            'Quellpaletten merken
                            If mdePosRefPal.Palette IsNot Nothing Then
                                If Not QuellPaletten.Contains(mdePosRefPal.Palette.CollectionKey) Then
                                    QuellPaletten.Add(mdePosRefPal.Palette)
                                End If
                            End If
                        Next
                    Next

            End Select
        Next
    End Sub

    Private Sub UpdateMdeBelegStatus(ByVal ok As Boolean)
        ' Status der Positionsreferenzen aktualisieren
        For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionen
            ' Only plain pallet positions have their references updated; INFO and Teilmenge
            ' positions are skipped. The document status, SollbelegUpdate and the save then follow
            ' once.
            If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.aoMdePositionsTypen Then Continue For
            For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                UpdatePosReferenzStatus(ok, mdePosRef, 0, "", 0)
            Next
        Next
        UpdateBelegStatus(ok, 0, "")
        SollbelegUpdate()
        SaveBelegStatus()
    End Sub

#End Region

    ''' <summary>
    ''' Palettenmanager gibt entsprechende Referenz zurück
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads ReadOnly Property PalettenManager As PalettenManager
        Get
            ' Hides the base property with one typed as PalettenManager; the CType throws an
            ' InvalidCastException if the base returns an object of another type.
            Return CType(MyBase.PalettenManager, PalettenManager)
        End Get
    End Property
End Class
