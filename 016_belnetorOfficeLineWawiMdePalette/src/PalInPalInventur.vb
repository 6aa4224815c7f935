' Regroups pallets from an inventory MDE document into father pallets and writes the result as a
' new MDE document. Initialize reads the target MDE document code from the source document type's
' command text, so it must run before Execute. Execute walks the positions, gathers scanned
' pallets and attaches them to a new or existing father at each target storage place, recording
' child-to-father links in a dictionary. If no errors occur (and, with AutoVerarbeiten, no
' warnings), the palette manager runs and the new document, built from that dictionary and a
' father list, is saved in one transaction. A protocol entry and the document status are written
' in every case.
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration
Imports System.Text
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.MDE.MdeEnum
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools


Public Class PalInPalInventur
    Inherits MdeBuildBaseCore

    ''' <summary>
    ''' Target MDE document code, with spaces removed, used by getNewMdeBeleg to initialise the
    ''' generated document.
    ''' </summary>
    Private _zielMdeBelegKennzeichen As String

    ''' <summary>
    ''' Count of target-place positions handled in executePalInPal, written to the protocol.
    ''' </summary>
    Private _anzahlbuchungenOK As Integer
    Private _anzahlBuchungenFehlerhaft As Integer
    ''' <summary>
    ''' Maps each child pallet's ToString() to its father; filled by executeForsetzen and read by
    ''' synchronizeGescanntPal. Dictionary.Add throws on a duplicate key, so attaching the same
    ''' child twice in one run ends in Execute's Catch.
    ''' </summary>
    Private _versandeinheitenVater As New Dictionary(Of String, IPalette)

    ''' <summary>
    ''' Fathers that get their own position in the new document, created on first access and filled
    ''' without duplicates by synchronizeGescanntPal.
    ''' </summary>
    Public ReadOnly Property VersandeinheitenVaterToNewMdeBeleg() As List(Of belnetor.OfficeLine.Integration.Paletten.IPalette)
        Get
            If _versandeinheitenVaterToNewMdeBeleg Is Nothing Then _versandeinheitenVaterToNewMdeBeleg = New List(Of IPalette)
            Return _versandeinheitenVaterToNewMdeBeleg
        End Get
    End Property

    Private _versandeinheitenVaterToNewMdeBeleg As List(Of belnetor.OfficeLine.Integration.Paletten.IPalette)

    ''' <summary>
    ''' Exposes the base class's palette manager publicly; the getter adds no logic.
    ''' </summary>
    Public Shadows ReadOnly Property PalettenManager() As IPalettenManager
        Get
            Return MyBase.PalettenManager
        End Get
    End Property

    ''' <summary>
    ''' The base result is returned unchanged; the lookup below only prepares
    ''' _zielMdeBelegKennzeichen.
    ''' </summary>
    Public Overloads Overrides Function Initialize(man As Mandant, belegjahr As Short, mdeBeleg As belnetor.OfficeLine.Wawi.MDE.MdeBeleg, errors As ApplicationStateInfo, autoVerarbeiten As Boolean) As Boolean
        Dim baseResult As Boolean = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        Dim mdeBelegArt As String
        Dim mdeBelegArt1 As String
        Dim belegArtsFilter As String
        ' The document code is quoted through SqlStrings.ToSqlString before going into the lookup
        ' filter.
        belegArtsFilter = String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))
        mdeBelegArt = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", belegArtsFilter))

        ' The command value of the matching abaMdeBelegarten row is parsed for its MdeBelegart
        ' parameter, which names the document type to create.
        mdeBelegArt1 = ConversionHelper.ToString(Expression.GetParameter(mdeBelegArt, "MdeBelegart"))
        _zielMdeBelegKennzeichen = mdeBelegArt1.Replace(" ", "")
        Return baseResult
    End Function

    Public Overrides Sub Execute()
        Dim success As Boolean = True
        Dim oldTransactionStatus As String = "<n.v.>"
        Dim begunTransaction As Boolean = False
        Try
            ' Exit Sub inside Try still runs the Finally block, so these early exits still write
            ' the protocol and, with success still True, mark the source document as processed.
            If Not MdeBelegarten.MdeBelegartIstInventur(Man, MdeBeleg.MdeBelegKennzeichen) Then Exit Sub
            If MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.NichtOnline Then Exit Sub
            OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionen.Count))

            PalettenManager.IgnorePrepareLagerbuchung = True

            ' Builds the pallet hierarchy and fills _versandeinheitenVater before any transaction
            ' is opened.
            executePalInPal()

            ' Errors always fail the run; warnings fail it only when AutoVerarbeiten is set.
            ' For example, with AutoVerarbeiten False, one warning and no errors,
            ' success is True.
            success = (Not AutoVerarbeiten Or MdeBeleg.Errors.NumberOfWarnings = 0) And MdeBeleg.Errors.NumberOfErrors = 0

            ' Without a successful grouping no transaction is started, and begunTransaction stays
            ' False so the Catch does not roll back.
            If Not success Then Exit Sub

            Man.MainDevice.GenericConnection.BeginTransaction()
            begunTransaction = True

            PalettenManager.ExecuteBeforeOL()
            PalettenManager.ExecuteAfterOL()
            ' Evaluated again with the same rule, so errors or warnings logged by the two
            ' palette-manager steps stop the save and cause a rollback.
            success = (Not AutoVerarbeiten Or MdeBeleg.Errors.NumberOfWarnings = 0) And MdeBeleg.Errors.NumberOfErrors = 0


            If success Then
                Dim newMdeBeleg As MdeBeleg
                newMdeBeleg = getNewMdeBeleg()
                ' Order matters: the document is created first, then tagged with its source, then
                ' filled with positions, and only then saved.
                addSourceBelegToMdeBeleg(newMdeBeleg)
                addSourceArtikelPositionenToMdeBeleg(newMdeBeleg)
                If Not newMdeBeleg.Save(0, False) Then
                    ' A failed save hands its errors to the source document so they reach the
                    ' protocol and status.
                    newMdeBeleg.Errors.CopyTo(MdeBeleg.Errors)
                    success = False
                End If
            End If

            If success Then
                PrintPalettenPrepare()
                Man.MainDevice.GenericConnection.CommitTransaction()
            Else
                Man.MainDevice.GenericConnection.RollbackTransaction()
            End If

            ' Cleared after commit or rollback so an exception raised later in this block does not
            ' trigger a second rollback.
            begunTransaction = False
        Catch ex As Exception
            If begunTransaction Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
            End If
            success = False
            ' Any exception is recorded on the source document as error 25020 with its message
            ' rather than being rethrown.
            MdeBeleg.Errors.AppendError(25020, ex.Message)
        Finally
            MdeProtokoll.AddItem(Me.MdeBeleg, String.Empty, Decimal.Zero, Decimal.Zero, _anzahlbuchungenOK, _anzahlBuchungenFehlerhaft, Nothing, MdeBeleg.Belegdatum, Nothing, oldTransactionStatus, Errors.GetDescriptionSummary())
            MdeProtokoll.Save()
            UpdateBelegStatus(success, Nothing, "")

            ' Only a successful run flags the source row as processed; the row is identified by
            ' document id, session, machine and client.
            If success Then
                Dim updateSql As New StringBuilder
                updateSql.Append("UPDATE abaMdeBelege")
                updateSql.Append(" SET IstBearbeitet = -1")
                updateSql.AppendFormat(" WHERE MdeBelID = {0}", MdeBeleg.MdeBelID)
                updateSql.AppendFormat("  AND SessionID = {0}", MdeBeleg.SessionId)
                updateSql.AppendFormat("  AND MachineID = {0}", SqlStrings.ToSqlString(MdeBeleg.MachineID))
                updateSql.AppendFormat("  AND Mandant = {0}", Man.Id)
                Man.MainDevice.GenericConnection.ExecuteNonQuery(updateSql.ToString())
            End If

            SaveBelegStatus()
            MdeBeleg.Dispose()

            OnMeterRemove(New TaskMeterInitEventArgs("", MdeBeleg.MdePositionen.Count))
        End Try
    End Sub

    ''' <summary>
    ''' Attaches each child to the father and records the link; a missing father leaves the children
    ''' untouched.
    ''' </summary>
    Private Sub executeForsetzen(vaterpalette As IPalette, childPaletten As belnetor.OfficeLine.Integration.Paletten.PalettenCollectionBase)
        If vaterpalette Is Nothing Then Exit Sub

        For Each currentChild In childPaletten
            PalettenManager.AddPalette2Palette(vaterpalette, currentChild)
            _versandeinheitenVater.Add(currentChild.ToString(), vaterpalette)
        Next
    End Sub

    ''' <summary>
    ''' A new father is created empty, marked with the employee number of the document's recorder
    ''' and placed at the target storage place before the children are attached.
    ''' </summary>
    Private Sub executeErzeugen(childPaletten As belnetor.OfficeLine.Integration.Paletten.PalettenCollectionBase, zielLPKennung As Integer)
        Dim newVater As IPalette
        newVater = PalettenManager.GetNewPalette("", 0)
        newVater.HergestelltVonBenutzer = BasicFunctions.Mitarbeiternummer(Man, MdeBeleg.MdeErfasser)
        newVater.LagerplatzID = zielLPKennung

        executeForsetzen(newVater, childPaletten)
    End Sub

    Private Sub executePalInPal()
        ' The run starts as online only when the document type's mode is Online; a VonLagerplatz
        ' position switches it on for the following bookings.
        Dim istOnlineDurchlauf As Boolean = MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.Online
        Dim currentPaletten As New belnetor.OfficeLine.Integration.Paletten.PalettenCollectionBase(Me.Man, Nothing, Errors)
        Dim lastVater As IPalette

        For Each position In MdeBeleg.MdePositionen
            Select Case position.lPosType
                Case aoMdePositionsTypen.VonLagerplatz
                    istOnlineDurchlauf = True

                ' A target-place position closes the group collected so far. For example
                ' VonLagerplatz, Lagerbuchung with pallet A, Lagerbuchung with pallet B, then
                ' ZielLagerplatzRf without a pallet reference creates one new father holding A and
                ' B and raises _anzahlbuchungenOK to 1.
                Case aoMdePositionsTypen.ZielLagerplatzRf
                    '//Abschliessen des Online Durchlaufes
                    If position.MdePosReferenzen(0).MdePosRefPaletten.Count = 0 Then
                        executeErzeugen(currentPaletten, position.LagerplatzID)
                        _anzahlbuchungenOK = _anzahlbuchungenOK + 1
                    Else
                        '//In der Vaterreferenze steht normaler weise die Verpakungseinheit des Vaters!
                        lastVater = PalettenManager.GetPaletteStamm(position.MdePosReferenzen(0).MdePosRefPaletten(0).Versandeinheit, position.MdePosReferenzen(0).MdePosRefPaletten(0).Belegjahr)
                        lastVater.LagerplatzID = position.LagerplatzID

                        Dim removeItems As Integer
                        If lastVater.ChildPaletten.Count > 0 Then
                            removeItems = lastVater.ChildPaletten.Count - 1

                            ' Every current child is detached before the new group is attached;
                            ' the loop runs from the last index down so indices stay valid if
                            ' detaching shrinks ChildPaletten.
                            For u As Integer = removeItems To 0 Step -1
                                Dim currentSubPal As IPalette = lastVater.ChildPaletten(u)
                                PalettenManager.RemovePaletteFromVater(currentSubPal)
                            Next
                        End If

                        executeForsetzen(lastVater, currentPaletten)
                        _anzahlbuchungenOK = _anzahlbuchungenOK + 1
                    End If
                    ' A fresh collection and the default online state start the next group.
                    currentPaletten = New belnetor.OfficeLine.Integration.Paletten.PalettenCollectionBase(Me.Man, Nothing, Errors)
                    istOnlineDurchlauf = MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.Online

                Case aoMdePositionsTypen.Lagerbuchung
                    ' Bookings outside an online run are skipped, so their pallets join no group.
                    If Not istOnlineDurchlauf Then Continue For

                    For Each mdePositionReferenz In position.MdePosReferenzen
                        For Each mdePosRefPal As MdePositionRefPal In mdePositionReferenz.MdePosRefPaletten
                            Dim currentPal As IPalette
                            currentPal = PalettenManager.GetPalette(mdePosRefPal.Versandeinheit, mdePosRefPal.Belegjahr)
                            ' Pallets the manager cannot find are left out of the group.
                            If currentPal Is Nothing Then Continue For
                            currentPaletten.Add(currentPal)
                        Next
                    Next
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Copies every position except intermediate-address, source-place and target-place ones,
    ''' redirects the copies' pallet references to their fathers, then adds one intermediate-address
    ''' position per father. The copy loop must come first because it fills
    ''' VersandeinheitenVaterToNewMdeBeleg.
    ''' </summary>
    Private Sub addSourceArtikelPositionenToMdeBeleg(ByVal mdeBelegDest As MdeBeleg)
        Dim newMdePosition As MdeBelegPosition
        '//Kopieren
        For Each position In MdeBeleg.MdePositionen
            Select Case position.lPosType
                Case aoMdePositionsTypen.zwischenadresse
                    Continue For
                Case aoMdePositionsTypen.VonLagerplatz
                    Continue For
                Case aoMdePositionsTypen.ZielLagerplatzRf
                    Continue For
            End Select

            newMdePosition = mdeBelegDest.addPosition()
            newMdePosition.CopyValues(position, True, True)
            synchronizeGescanntPal(newMdePosition)
        Next

        '//Neue Palettenbuchungen mit ZielLPkennung anlegen
        For Each item In VersandeinheitenVaterToNewMdeBeleg
            Dim newMdePosZiel As MdeBelegPosition = mdeBelegDest.addPosition()
            newMdePosZiel.lPosType = aoMdePositionsTypen.zwischenadresse
            newMdePosZiel.LagerplatzID = item.LagerplatzID
            Dim newMdReferenzZiel As MdePositionReferenz = newMdePosZiel.addMdePositionReferenz()
            ' The father's own reference is marked as scanned with itself.
            Dim newPalRefIn As MdePositionRefPal = newMdReferenzZiel.AddMdePositionPalette(item.Versandeinheit, item.Belegjahr)
            newPalRefIn.GescanntMitVersandeinheit = item.Versandeinheit
            newPalRefIn.GescanntMitBelegJahr = item.Belegjahr
        Next
    End Sub

    ''' <summary>
    ''' For each pallet reference that has a father, sets its scanned-with pallet to the father,
    ''' moves the object two Parent levels up to the father's storage place, and queues the father
    ''' once for its own position.
    ''' </summary>
    Private Sub synchronizeGescanntPal(ByVal mdePosNew As MdeBelegPosition)
        '//Es kann niemals mehr als einen Vater geben.
        For Each mdePosReferenz In mdePosNew.MdePosReferenzen
            For Each mdePosRefPal As MdePositionRefPal In mdePosReferenz.MdePosRefPaletten
                Try
                    ' Item throws when the key is missing; the empty Catch turns that into
                    ' skipping references without a father.
                    Dim vaterPal As IPalette = _versandeinheitenVater.Item(mdePosRefPal.ToString)
                    If vaterPal Is Nothing Then Continue For
                    mdePosRefPal.GescanntMitVersandeinheit = vaterPal.Versandeinheit
                    mdePosRefPal.GescanntMitBelegJahr = vaterPal.Belegjahr
                    mdePosRefPal.Parent.Parent.LagerplatzID = vaterPal.LagerplatzID
                    If Not VersandeinheitenVaterToNewMdeBeleg.Contains(vaterPal) Then
                        VersandeinheitenVaterToNewMdeBeleg.Add(vaterPal)
                    End If

                Catch ex As Exception
                    'Mach kurzen Prozess! 
                End Try
            Next
        Next
    End Sub

    Private Function getNewMdeBeleg() As MdeBeleg
        Dim newMdeBeleg As New MdeBeleg
        ' Initialize runs before and after CopyValues, so the target code and year are applied
        ' again once the source values have been copied.
        newMdeBeleg.Initialize(Man, MdeBeleg.Belegjahr, _zielMdeBelegKennzeichen)

        newMdeBeleg.CopyValues(MdeBeleg, False, True)
        newMdeBeleg.Initialize(Man, MdeBeleg.Belegjahr, _zielMdeBelegKennzeichen)

        newMdeBeleg.Belegdatum = DateTime.Now
        ' Empty document code and type fall back to the MDE code and type set by Initialize.
        If Info.IsNullOrEmpty(newMdeBeleg.Belegkennzeichen) Then newMdeBeleg.Belegkennzeichen = newMdeBeleg.MdeBelegKennzeichen
        If Info.IsNullOrEmpty(newMdeBeleg.Belegart) Then newMdeBeleg.Belegart = newMdeBeleg.MdeBelegArt
        Return newMdeBeleg
    End Function

    ''' <summary>
    ''' Stores the source document's id, machine and session as properties so the new document can
    ''' be traced back to it.
    ''' </summary>
    Private Sub addSourceBelegToMdeBeleg(ByVal mdeBel As MdeBeleg)
        Dim eigenschaft As MdeObjektEigenschaft

        eigenschaft = mdeBel.Eigenschaften.AddItem("SourceMdeBelID")
        eigenschaft.Wert = MdeBeleg.MdeBelID.ToString

        eigenschaft = mdeBel.Eigenschaften.AddItem("SourceMachineID")
        eigenschaft.Wert = MdeBeleg.MachineID.ToString

        eigenschaft = mdeBel.Eigenschaften.AddItem("SourceSessionID")
        eigenschaft.Wert = MdeBeleg.SessionId.ToString
    End Sub

End Class
