' Builds stock-location bookings from an MDE document and posts them in one database transaction.
' Prepare runs every position through AddPosition and AddLagerbuchung, which turn each open
' reference of an article position into a belnetorLagerplatzBuchung in Lagerbuchungen. Each
' booking carries its source and target place handles packed into MeldungsText and its reference
' in GarritixProperties. Execute calls SaveLagerbuchungen, which reads those values back, saves
' every booking under the shared LagerJob, runs the follow-up steps, and then commits or rolls
' back. Initialize must run first, because both phases need the LagerFunctions and LagerJob it
' creates.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Wawi.Extension
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.Sage100.Integration.Lager
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools

Public Class MdeBuildLager : Inherits MdeBuildBase

    ''' <summary>
    ''' These events report progress during SaveLagerbuchungen: the three Meter events are raised
    ''' when UseOwnMeter is set, and StatusSet/StatusReset are raised otherwise.
    ''' </summary>
    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)
    Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)
    Public Event StatusReset As EventHandler(Of EventArgs)

    Private Const _modulname As String = "MdeBuildLager"

    ''' <summary>
    ''' Created on first access, so callers never get Nothing. AddLagerbuchung adds to it, keyed by
    ''' the reference's ToString, and SaveLagerbuchungen walks it by index in insertion order.
    ''' </summary>
    Public ReadOnly Property Lagerbuchungen As LagerplatzBuchungCollection
        Get
            If _lagerbuchungen Is Nothing Then _lagerbuchungen = New LagerplatzBuchungCollection
            Return _lagerbuchungen
        End Get
    End Property
    ''' <summary>
    ''' Initialize overwrites whatever was assigned here. AddLagerbuchung and validateSave read the
    ''' backing field and refuse to work when it is Nothing.
    ''' </summary>
    Public Property LagerFunctions As Renlarex.OfficeLine.Wawi.LagerEngine.LagerFunctions
        Get
            Return _lagerFunctions
        End Get
        Set(value As Renlarex.OfficeLine.Wawi.LagerEngine.LagerFunctions)
            _lagerFunctions = value
        End Set
    End Property
    ''' <summary>
    ''' Shared by every booking in one save: its JobHandle is stamped on each booking, passed to the
    ''' status updates and written to the protocol.
    ''' </summary>
    Public Property LagerJob As Renlarex.OfficeLine.Wawi.LagerEngine.LagerJob
        Get
            Return _lagerJob
        End Get
        Set(value As Renlarex.OfficeLine.Wawi.LagerEngine.LagerJob)
            _lagerJob = value
        End Set
    End Property

    Private _lagerFunctions As Renlarex.OfficeLine.Wawi.LagerEngine.LagerFunctions
    Private _lagerJob As Renlarex.OfficeLine.Wawi.LagerEngine.LagerJob
    Private _lagerbuchungen As LagerplatzBuchungCollection

    Private _addInLager As Object

    ''' <summary>
    ''' Attached in SaveLagerbuchungen to each booking's Message.MessageBox, so message prompts
    ''' raised while saving go through the base class handling.
    ''' </summary>
    Public Overrides Sub Message_MessageBox(sender As Object, e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        MyBase.Message_MessageBox(sender, e)
    End Sub
    ''' <summary>
    ''' Creates the engine objects only after the base initialization succeeded, dated with the
    ''' document date and the given year. Returns True only if no error has been collected so far,
    ''' including errors from the base call.
    ''' </summary>
    Public Overrides Function Initialize(man As Mandant, belegjahr As Short, mdeBeleg As MdeBeleg, errors As ApplicationStateInfo, autoVerarbeiten As Boolean) As Boolean
        If MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten) Then
            _lagerFunctions = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerFunctions(man, mdeBeleg.Belegdatum, belegjahr)
            _lagerJob = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerJob(man, mdeBeleg.Belegdatum, belegjahr)
            ' Reads a boolean from the all-users property store, defaulting to False. It decides
            ' whether a booking saved with a nonzero status still counts as success in
            ' SaveLagerbuchungen.
            Me.TrotzWarnungSpeichern = man.PropertyManager.PropertiesAllUsers.GetBoolean(250200448, False)
            Return Me.Errors.NumberOfErrors = 0
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Errors that AddPosition collects are not returned here. They stay in Errors, and because
    ''' SaveLagerbuchungen refuses to start while Errors holds any error, they block the whole save.
    ''' </summary>
    Public Overrides Sub Prepare()
        MdeBelegVorbereiten()
        For Each mdePos As MdeBelegPosition In Me.MdeBeleg.MdePositionenAll
            Me.AddPosition(mdePos)
        Next
    End Sub
    Public Overrides Sub Execute()
        Me.SaveLagerbuchungen()
    End Sub
    ''' <summary>
    ''' Only article positions with a positive quantity produce bookings; every other position is
    ''' accepted unchanged with True. False means the booking build ended with Nothing while errors
    ''' exist, which separates a real failure from the Nothing returned for skipped input.
    ''' </summary>
    Public Function AddPosition(mdePos As MdeBelegPosition) As Boolean
        Dim lagerbewegungsart As String = Me.MdeBeleg.Belegkennzeichen
        Dim bewegungsdatum As Date
        Dim belegdatum As Date = Me.MdeBeleg.Belegdatum
        ' An empty document date falls back to today, and the time part is dropped so the movement
        ' date is a pure date.
        If Info.IsNullOrEmpty(belegdatum) Then belegdatum = Today.Date
        bewegungsdatum = belegdatum.Date
        If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
            If mdePos.Menge > Decimal.Zero Then
                Dim lpb As LagerplatzBuchung = Me.AddLagerbuchung(mdePos, lagerbewegungsart, bewegungsdatum, String.Empty)
                If lpb Is Nothing And Me.Errors.Count > 0 Then Return False
                If Me.MdeBelegHelper.MdeBelegArtHelper.BelegArt.OnlineProduktionModus <> MdeEnum.MdeOnlineProduktionModus.None Then
                End If
            End If
        Else
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Creates one booking per open reference of the position and appends each one to
    ''' Lagerbuchungen. It returns the last booking built, or Nothing on invalid input or a failed
    ''' place check. When a place check fails, the method stops at that reference, but bookings
    ''' already added for earlier references of the same position stay in the collection.
    ''' </summary>
    Public Function AddLagerbuchung(mdePos As MdeBelegPosition, lagerbewegungsart As String, bewegungsdatum As Date, referenz As String) As LagerplatzBuchung

        Dim existsCharge As Boolean = False
        Dim errorText As String = String.Empty
        Dim hasNachweispflicht As Boolean = False
        Dim hasChargenpflicht As Boolean = False
        Dim tagJob As String = String.Empty
        Dim tagPos As String = String.Empty
        Dim tagBestMenge As Decimal = Decimal.Zero
        Dim tagLMBewMenge As Decimal = Decimal.Zero

        Dim herkunft As Lagerplatz = Nothing
        Dim ziel As Lagerplatz = Nothing
        Dim lpb As belnetorLagerplatzBuchung = Nothing
        Dim bewegungsart As Lagerbewegungsart = Nothing
        Dim rollBackNecessary As Boolean = True
        Try

            If mdePos Is Nothing Then Throw New ArgumentNullException("MdePosition")
            ' Non-article positions return Nothing without adding an error, so AddPosition treats
            ' them as skipped rather than failed.
            If Not mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                Return Nothing
            End If
            If _lagerFunctions Is Nothing Then
                Errors.AppendError(5620, MdeConst.LoadResString(620), False)
                Return Nothing
            End If

            ' References already marked processed or with zero base quantity are skipped, so
            ' re-running Prepare does not book them twice.
            For i As Integer = 0 To mdePos.MdePosReferenzen.Count - 1

                Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen(i)
                If mdePosRef.IstVerarbeitet Then
                    Continue For
                End If
                If mdePosRef.MengeBasis = Decimal.Zero Then
                    Continue For
                End If

                ' Fresh place, booking and movement-type objects are built per reference so that
                ' no state carries over between bookings of the same position.
                herkunft = New Lagerplatz(Man, Me.MdeBeleg.Belegdatum)
                ziel = New Lagerplatz(Man, Me.MdeBeleg.Belegdatum)
                lpb = New belnetorLagerplatzBuchung(Man, Me.MdeBeleg.Belegdatum, Me.MdeBeleg.Belegjahr)
                bewegungsart = New Lagerbewegungsart(Man, Me.MdeBeleg.Belegdatum)
                lpb.Lagerbewegungsart = bewegungsart
                lpb.Lagerbewegungsart.Bewegungsart = lagerbewegungsart
                lpb.BuchungsHandle = 0
                lpb.Referenz = referenz

                lpb.Bewegungsdatum = bewegungsdatum.Date

                lpb.Artikelnummer = mdePos.Artikelnummer
                lpb.AuspraegungsHandle = mdePos.AuspraegungID
                tagBestMenge = mdePosRef.MengeBasis
                ' Converts the base quantity to storage units. For example, base 12 for an article
                ' whose storage unit holds 6 base units gives MengeLager 2 and MengeBasis 12.
                tagLMBewMenge = mdePos.ArtikelHelper.GetMenge(tagBestMenge, ArtikelMengenart.Lagereinheit)
                lpb.MengeLager = tagLMBewMenge
                lpb.MengeBasis = tagBestMenge

                'Lagerbewegungsart Vorbelegungen / Grobbuchung
                Dim mek As Decimal = mdePos.ArtikelHelper.GetLetzterMEK()
                ' Default cost comes from the article's last purchase price per base unit. With
                ' mek 2.5 and base 12, Einstandspreis is 30; with MengeLager 2, Einzelpreis is 15.
                lpb.MittlererEKPreis = mek 'get letzter mek basis
                lpb.Einstandspreis = mek * tagBestMenge
                ' Guards the division; with zero storage quantity Einzelpreis keeps its default.
                If lpb.MengeLager <> Decimal.Zero Then
                    lpb.Einzelpreis = lpb.Einstandspreis / lpb.MengeLager
                End If

                ' Prices captured on the device replace the default cost. A total price applies
                ' first, and a unit price overrides it in turn as Einzelpreis times MengeLager,
                ' e.g. 3 × 2 = 6. Neither changes lpb.Einzelpreis.
                If mdePos.Gesamtpreis > Decimal.Zero Then
                    lpb.Einstandspreis = mdePos.Gesamtpreis
                End If

                If mdePos.Einzelpreis > Decimal.Zero Then
                    lpb.Einstandspreis = mdePos.Einzelpreis * lpb.MengeLager

                End If

                ' For outgoing movements and transfers of articles without a removal method, the
                ' full storage quantity is booked off with BestandsHandle 0.
                If bewegungsart.IstAbgang Or bewegungsart.IstUmbuchung Then
                    If String.IsNullOrEmpty(LagerFunctions.Entnahmeverfahren(lpb.Artikelnummer)) Then
                        lpb.AbbuchBestand.BestandsHandle = 0
                        lpb.AbbuchBestand.Abbuchmenge = tagLMBewMenge
                    End If

                End If

                'check lp Kennung = platzHandle und Namen bei auswahl Lagerplatz
                herkunft.PlatzHandle = mdePos.HerkunftsLPKennung
                ' The target place comes from the position's LagerplatzID and the source place
                ' from HerkunftsLPKennung.
                ziel.PlatzHandle = mdePos.LagerplatzID

                tagJob = String.Empty
                lpb.MeldungsText = tagJob
                ' MeldungsText is used as a parameter carrier until saving. SaveLagerbuchungen
                ' reads Ziellagerplatz and Herkunftslagerplatz back from it to rebuild the place
                ' objects, then clears it before Save.
                tagJob = Expression.SetParameter(tagJob, "Ziellagerplatz", ziel.PlatzHandle)
                tagJob = Expression.SetParameter(tagJob, "Herkunftslagerplatz", herkunft.PlatzHandle)
                tagJob = Expression.SetParameter(tagJob, "MDE-Position", mdePos.PosIndex)
                tagJob = Expression.SetParameter(tagJob, "MDE-PositionReferenz", mdePosRef.ReferenzBelPosId)
                lpb.MeldungsText = tagJob

                tagPos = Expression.SetParameter(tagPos, "SessionId", mdePos.SessionId)
                tagPos = Expression.SetParameter(tagPos, "MachineID", mdePos.MachineID)
                tagPos = Expression.SetParameter(tagPos, "MdeBelID", mdePos.MdeBelID)
                tagPos = Expression.SetParameter(tagPos, "MdeBelPosID", mdePos.MdeBelPosId)
                tagPos = Expression.SetParameter(tagPos, "MDE-PositionReferenz", mdePosRef.ReferenzBelPosId)
                ' The position identifiers are appended after the job parameters, separated by a
                ' space. When no job parameters exist, they become the whole text.
                If Len(lpb.MeldungsText) > 0 Then
                    lpb.MeldungsText = [String].Format("{0} {1}", lpb.MeldungsText, tagPos)
                Else
                    lpb.MeldungsText = tagPos
                End If

                'check validation ok Zugang 
                If bewegungsart.IstZugang Then
                    mdePosRef.Parent.LagerplatzID = mdePosRef.Parent.LagerplatzID
                    ' Each movement type needs its place: incoming needs a target handle of at
                    ' least 1, outgoing needs a source, and a transfer needs both. Errors go to
                    ' the position as raw text and to the build with the position index formatted
                    ' in.
                    If ziel.PlatzHandle < 1 Then
                        errorText = MdeConst.LoadResString(605)
                        mdePos.Errors.AppendError(5405, errorText, False)
                        errorText = [String].Format(My.Resources.errPosMeldung, mdePos.PosIndex, errorText)
                        Errors.AppendError(5405, errorText, False)
                        Return Nothing
                    End If
                ElseIf bewegungsart.IstAbgang Then
                    ' For outgoing movements the parent's LagerplatzID is switched to the source
                    ' place, so the production-storage check in the palette block tests the place
                    ' the goods leave.
                    mdePosRef.Parent.LagerplatzID = mdePosRef.Parent.HerkunftsLPKennung
                    If herkunft.PlatzHandle < 1 Then
                        errorText = MdeConst.LoadResString(606)
                        mdePos.Errors.AppendError(5406, errorText, False)
                        errorText = [String].Format(My.Resources.errPosMeldung, mdePos.PosIndex, errorText)
                        Errors.AppendError(5406, errorText, False)
                        Return Nothing
                    End If
                ElseIf bewegungsart.IstUmbuchung Then
                    mdePosRef.Parent.LagerplatzID = mdePosRef.Parent.LagerplatzID
                    If ziel.PlatzHandle < 1 Then
                        errorText = MdeConst.LoadResString(605)
                        mdePos.Errors.AppendError(5405, errorText, False)
                        errorText = [String].Format(My.Resources.errPosMeldung, mdePos.PosIndex, errorText)
                        Errors.AppendError(5405, errorText, False)
                        Return Nothing
                    End If
                    If herkunft.PlatzHandle < 1 Then
                        errorText = MdeConst.LoadResString(606)
                        mdePos.Errors.AppendError(5406, errorText, False)
                        errorText = [String].Format(My.Resources.errPosMeldung, mdePos.PosIndex, errorText)
                        Errors.AppendError(5406, errorText, False)
                        Return Nothing
                    End If
                End If

                ' Both duties are taken from the article helper's flag values via
                ' BitOperations.IsTrue. They decide whether serial numbers and lots from the
                ' reference are copied into the booking.
                hasNachweispflicht = BitOperations.IsTrue(mdePos.ArtikelHelper.Nachweispflicht, 2)
                hasChargenpflicht = BitOperations.IsTrue(mdePos.ArtikelHelper.Chargenpflicht, 2)
                lpb.SerienNummernPflichtigkeit = hasNachweispflicht
                lpb.ChargenPflichtigkeit = hasChargenpflicht

                'Serien //Chargenpflichtigkeit //kontrolle und anfügen in lagerplatzbuchung
                If hasNachweispflicht Then

                    ' The serial numbers scanned for this reference are copied into the booking
                    ' one to one.
                    If lpb.SerienNummernCollection Is Nothing Then lpb.SerienNummernCollection = New SeriennummernEintragCollection
                    For jj As Integer = 0 To mdePosRef.MdePosRefSeriennummern.Count - 1
                        lpb.SerienNummernCollection.Add(mdePosRef.MdePosRefSeriennummern(jj).ToSeriennummernEintrag)
                    Next

                End If

                ' Lots are merged case-insensitively: scanning "ab1" with 2 and "AB1" with 3
                ' yields one entry holding 5, stored under the spelling added first.
                If hasChargenpflicht Then
                    If lpb.ChargenCollection Is Nothing Then lpb.ChargenCollection = New ChargenEintragCollection
                    For jj As Integer = 0 To mdePosRef.MdePosRefChargen.Count - 1
                        Dim mdeRefCharge As MdePositionRefCh = mdePosRef.MdePosRefChargen(jj)
                        existsCharge = False
                        For Each charge As ChargenEintrag In lpb.ChargenCollection
                            If mdeRefCharge.Charge.ToUpper = charge.Charge.ToUpper Then
                                existsCharge = True
                                charge.Menge += mdeRefCharge.Menge
                                Exit For
                            End If
                        Next
                        If Not existsCharge Then lpb.ChargenCollection.Add(mdeRefCharge.ToChargenEintrag)
                    Next
                End If

                'Paletten
                If mdePosRef.MdePosRefPaletten.Count > 0 Then
                    ' Heutiges Verhalten übernehmen: wenn keine Palette dann auch kein AddPalette - sonst endlosschleife im addin
                    If Not PalettenManager Is Nothing Then
                        ' Only the first scanned palette of the reference is added to the booking.
                        ' RemoveFromVater is set when that palette was not scanned together with a
                        ' shipping unit.
                        PalettenManager.BehaviorConfig.RemoveFromVater = String.IsNullOrEmpty(mdePosRef.MdePosRefPaletten(0).GescanntMitVersandeinheit)
                        ' falls kein_lager_pflicht gesetzt ist, soll der GARRITIX.Dock_In bei der Wareneingangsbuchung
                        ' für Produktionsläger berüchsichtigt werden. Dies ist für die Rekursion sicherzustellen (OM-31479)
                        If PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.KeinLagerPflicht Then
                            If MdeBasicFunctions.IstProduktionslager(Man, mdePosRef.Parent.LagerplatzID) Then
                                PalettenManager.BehaviorConfig.RemoveFromVater = True
                            End If
                        End If
                        'Paletten anfügen wenn vorhanden in lagerplatzbuchung
                        mdePosRef.MdePosRefPaletten(0).PalettePosition = PalettenManager.AddPalette(mdePosRef.MdePosRefPaletten(0).PalettePosition, mdePosRef.ToLagerPos, mdePosRef.MdePosRefPaletten(0).MdePosRefPalCollis.ToColliCollection, Nothing, lpb, mdePos.LagerplatzID)

                        ' A failed AddPalette does not stop the booking. The manager's errors are
                        ' moved onto the reference and then cleared, so they do not show up again
                        ' on the next palette call.
                        If mdePosRef.MdePosRefPaletten(0).PalettePosition Is Nothing Then
                            If PalettenManager.Errors.Count > 0 Then
                                mdePosRef.Errors.AppendError(25020, PalettenManager.Errors.GetDescriptionSummary())
                                PalettenManager.Errors.Clear()
                            End If
                        End If

                    End If
                End If

                'Wenn UMbuchung = true
                If bewegungsart.IstUmbuchung Then
                    'if lagerplatz Herkunftslagerplatz = ziellagerplatz then
                    If mdePos.HerkunftsLPKennung = mdePos.LagerplatzID Then
                        'umbuchung auf gleichen platz, nichts umbuchen, aber OK
                        mdePosRef.IstVerarbeitet = True
                        Continue For
                    End If
                End If

                ' The reference is stored in the booking's GarritixProperties; SaveLagerbuchungen
                ' uses it to find the position again and update its status.
                Dim tagLPB As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung = lpb
                tagLPB.GarritixProperties.ObjectValues("MdePosRef") = mdePosRef

                If Not Me.PalettenManager Is Nothing Then
                    ' Palette handling is attached to the booking itself, and the manager's own
                    ' GARRITIX processing is switched off for it.
                    Me.PalettenManager.IgnoreGARRITIX = True
                End If
                If Not Me.PalettenManager Is Nothing Then
                    PalettenIntegrationFactory.SetPalettenManager(Me.PalettenManager, lpb)
                End If

                ' Transfers onto the same place never reach this line, so nothing is saved for
                ' them, although their reference is marked processed.
                Me.Lagerbuchungen.Add(lpb, mdePosRef.ToString)
                mdePosRef.ZielLagerbuchung = lpb
            Next


        Catch ex As Exception
            ' Exceptions are logged into Errors and not rethrown. AddPosition then sees an error
            ' count above zero, and SaveLagerbuchungen refuses to run.
            Tools.LogError(ex, Me.Errors)
        End Try

        ' lpb still holds the booking last constructed, even if it ended at the same-place
        ' transfer shortcut without being added.
        Return lpb

    End Function

    ''' <summary>
    ''' Posts all prepared bookings in one transaction on the mandant's connection. The order is:
    ''' validation, palette sync, online production, bookings, job user update, online production
    ''' items, after-save hooks, the rollback check, closing the transport unit, the target document
    ''' update, the document status, and then commit or rollback. Protocol and status are always
    ''' written in the Finally block, even when validation returns False before any transaction
    ''' starts.
    ''' </summary>
    Public Function SaveLagerbuchungen() As Boolean

        Dim saveError As Boolean = False

        Dim ok As Boolean = False

        Dim iRes As Integer = 0
        Dim nOK1 As Integer
        Dim nOK2 As Integer
        Dim mdePos As MdeBelegPosition
        Dim posRef As MdePositionReferenz
        Dim lpb As belnetorLagerplatzBuchung = Nothing
        Dim msg As String = String.Empty
        Dim herkunft As Lagerplatz
        Dim ziel As Lagerplatz
        Dim tagJob As String
        Dim transactionOLLagerbuchung As Boolean = False

        Try
            saveError = False

            ' Any error collected during Prepare, or any failed licence or device check, blocks
            ' the save before a transaction is opened.
            If Me.Errors.NumberOfErrors > 0 Then saveError = True
            If Not Me.validateSave() Then saveError = True

            nOK1 = 0
            nOK2 = 0

            If saveError Then Return False

            ' The flag is set together with BeginTransaction so that the Catch and Finally blocks
            ' know they must roll back.
            Man.MainDevice.GenericConnection.BeginTransaction() : transactionOLLagerbuchung = True


            If Not PalettenManager Is Nothing Then
                For Each kommb As belnetor.OfficeLine.Integration.Paletten.IKomBeleg In PalettenManager.KommBelegManager.KomBelege
                    ' The commission documents have their document flag cleared before anything is
                    ' saved in this transaction.
                    kommb.BelegKennzeichen = ""
                Next
            End If


            If Not MyBase.BeforeOLSave Then saveError = True

            If Not saveError Then
                ' Palette master data is synchronized before the bookings are saved, so each
                ' booking sees the palettes' updated places and parent links.
                Me.SynchronizeParentPaletten()
            End If

            If Not saveError Then
                If Me.MdeBelegHelper.MdeBelegArtHelper.BelegArt.OnlineProduktionModus <> MdeEnum.MdeOnlineProduktionModus.None Then
                    If Not SaveOnlineProduktion() Then saveError = True
                End If
            End If

            If Me.UseOwnMeter Then
                RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.SaveLager, Me.Lagerbuchungen.Count))
            Else
                RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.SaveLager))
            End If

            Debug.Print("Lagerbuchungen durchführen...")

            For j As Integer = 0 To Me.Lagerbuchungen.Count - 1

                ' Once any step has failed, the remaining bookings are not attempted, but the code
                ' after the loop still runs to roll back.
                If saveError Then Exit For

                iRes = 0
                ok = False
                mdePos = Nothing
                posRef = Nothing
                lpb = Nothing

                lpb = Me.Lagerbuchungen(j)


                ' Save and the message lines below read lpb.Errors, so an empty state object is
                ' supplied when none exists.
                If lpb.Errors Is Nothing Then lpb.Errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo

                ' This reads back the reference stored by AddLagerbuchung; without it no position
                ' is known for this booking.
                posRef = CType(lpb.GarritixProperties.ObjectValues("MdePosRef"), MdePositionReferenz)
                If Not posRef Is Nothing Then
                    mdePos = posRef.Parent
                End If

                tagJob = lpb.MeldungsText

                If Not mdePos Is Nothing Then
                    herkunft = New Lagerplatz(Man, mdePos.Parent.Belegdatum)
                    ziel = New Lagerplatz(Man, mdePos.Parent.Belegdatum)
                Else
                    herkunft = New Lagerplatz(Man, Me.MdeBeleg.Belegdatum)
                    ziel = New Lagerplatz(Man, Me.MdeBeleg.Belegdatum)
                End If

                ' The place handles are recovered from the parameters packed into MeldungsText; a
                ' missing parameter converts from an empty string.
                Dim katHerkunftsLPKennung As Integer = ConversionHelper.ToInt32(Expression.GetParameter(tagJob, "Herkunftslagerplatz", String.Empty))
                Dim katZielLPKennung As Integer = ConversionHelper.ToInt32(Expression.GetParameter(tagJob, "Ziellagerplatz", String.Empty))
                herkunft.PlatzHandle = katHerkunftsLPKennung
                ziel.PlatzHandle = katZielLPKennung

                ' MeldungsText is cleared so that after Save it holds only the messages produced
                ' by the save itself.
                lpb.MeldungsText = String.Empty

                Debug.Print("Lagerplatzbuchung speichern... (Save)")

                lpb.Message = New Renlarex.OfficeLine.Wawi.Basic.Message
                AddHandler lpb.Message.MessageBox, AddressOf Message_MessageBox

                ' Bookings without a positive base quantity are skipped without counting, messages
                ' or a status update.
                If lpb.MengeBasis <= Decimal.Zero Then Continue For

                lpb.GarritixProperties.IntegerValues("belnetorLagerJobID") = Me._lagerJob.JobHandle
                ' The status is read right after Save. ok with status 0 is clean; ok with a
                ' nonzero status is tolerated only when TrotzWarnungSpeichern is set; a False
                ' result always fails.
                ok = lpb.Save(herkunft, ziel, Me._lagerJob, TrotzWarnungSpeichern, False, True, True, False)
                iRes = lpb.Status

                If ok And iRes = 0 Then
                    Debug.Print([String].Format("Lagerplatzbuchung Art. {0} ({1} LME) speichern OK: Status: {2}; Meldungen: {3}; Errors: {4}", lpb.Artikelnummer, lpb.MengeLager, lpb.Status, lpb.MeldungsText, lpb.Errors.GetDescriptionSummary))
                ElseIf ok And iRes <> 0 Then
                    If TrotzWarnungSpeichern Then
                    Else
                        saveError = True
                    End If
                    Debug.Print([String].Format("Lagerplatzbuchung Art. {0} ({1} LME) speichern fehlgeschlagen: Status: {2}; Meldungen: {3}; Errors: {4}", lpb.Artikelnummer, lpb.MengeLager, lpb.Status, lpb.MeldungsText, lpb.Errors.GetDescriptionSummary))
                Else
                    saveError = True
                    Debug.Print([String].Format("Lagerplatzbuchung Art. {0} ({1} LME) speichern fehlgeschlagen: Status: {2}; Meldungen: {3}; Errors: {4}", lpb.Artikelnummer, lpb.MengeLager, lpb.Status, lpb.MeldungsText, lpb.Errors.GetDescriptionSummary))
                End If

                'errors
                If Not saveError Then
                    ' Messages from a successful save become warnings on the position, and
                    ' messages from a failed save become errors.
                    If Not String.IsNullOrEmpty(lpb.MeldungsText) Then mdePos.Errors.AppendWarning(5404, [String].Format("Position {0}: {1}", mdePos.PosIndex, lpb.MeldungsText))
                    If lpb.Errors.Count > 0 Then mdePos.Errors.AppendWarning(5404, [String].Format("Position {0}: {1}", mdePos.PosIndex, lpb.Errors.GetDescriptionSummary))
                Else
                    If Not String.IsNullOrEmpty(lpb.MeldungsText) Then mdePos.Errors.AppendError(5404, [String].Format("Position {0}: {1}", mdePos.PosIndex, lpb.MeldungsText))
                    If lpb.Errors.Count > 0 Then mdePos.Errors.AppendError(5404, [String].Format("Position {0}: {1}", mdePos.PosIndex, lpb.Errors.GetDescriptionSummary))
                End If

                'Create Messages
                If Not saveError Then
                    ' nOK1 counts clean saves and nOK2 counts every other outcome. For example,
                    ' three bookings with one tolerated warning give nOK1 2 and nOK2 1. Position
                    ' messages are copied to the build's Errors only in the nOK2 cases.
                    If (ok And iRes = 0) Then
                        nOK1 += 1
                    ElseIf (ok And iRes <> 0) AndAlso Me.TrotzWarnungSpeichern Then
                        nOK2 += 1
                        If mdePos.Errors.Count > 0 Then mdePos.Errors.CopyTo(Me.Errors)
                    Else
                        nOK2 += 1
                        If mdePos.Errors.Count > 0 Then mdePos.Errors.CopyTo(Me.Errors)
                    End If
                Else
                    nOK2 += 1
                    If mdePos.Errors.Count > 0 Then mdePos.Errors.CopyTo(Me.Errors)
                End If
                ' The reference status is updated for every attempted booking, failed ones
                ' included, using the job handle and the booking handle set by Save.
                UpdatePosReferenzStatus(ok, posRef, _lagerJob.JobHandle, _lagerJob.JobHandle, lpb.BuchungsHandle)

                lpb = Nothing
                posRef = Nothing
                mdePos = Nothing

                herkunft = Nothing
                ziel = Nothing

                ' A failed Save ends the loop at once unless TrotzWarnungSpeichern is set.
                If Not ok AndAlso Not Me.TrotzWarnungSpeichern Then
                    saveError = True
                    Exit For
                End If
                If Me.UseOwnMeter Then
                    RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())
                Else
                End If
            Next

            ' -------------------------------------------------------------

            If Me.UseOwnMeter Then
                ' Removes the meter or resets the status text, whichever the start of the run set
                ' up.
                RaiseEvent MeterRemove(Me, New EventArgs())
            Else
                RaiseEvent StatusReset(Me, New EventArgs())
            End If

            ' -------------------------------------------------------------

            If Not saveError Then
                ' The job's user is written only after all bookings succeeded.
                LagerJobDataProvider.UpdateLagerJobBenutzer(Man, _lagerJob.JobHandle, _lagerJob.Benutzer)
            End If

            ' -------------------------------------------

            If Not saveError AndAlso Me.MdeBelegHelper.MdeBelegArtHelper.BelegArt.OnlineProduktionModus <> MdeEnum.MdeOnlineProduktionModus.None Then
                Try
                    ' Online production items are saved inside the same transaction; an exception
                    ' here marks the run as failed and leads to rollback.
                    MdeOnlineProduktionItemDataProvider.Save(Me.Man, Me.MdeBelegHelper.MdeOnlineProduktionCollection)
                Catch ex As Exception
                    saveError = True
                    Tools.LogError(ex, Me.Errors)
                End Try
            End If

            ' -------------------------------------------------

            If Not saveError Then
                If Not Me.AfterOLSave() Then
                    saveError = True
                End If
            End If
            ' A nested operation may have left the connection pending rollback. The run is then
            ' treated as failed with error 5400 instead of attempting a commit.
            If Not saveError AndAlso Man.MainDevice.GenericConnection.PendingRollback Then
                saveError = True
                Me.Errors.AppendError(5400, My.Resources.errVerarbeitungAbgebrochenTransaktionRollback)
            End If


            If Not saveError AndAlso Me.MdeBeleg.TransporteinheitSchliessen Then
                MdeBasicFunctions.TransporteinheitSchliessen(Man, Me.MdeBeleg.TransportEinheit, Me.Errors)
            End If

            ' ---- SollbelegUpdate
            ' Belegposition Sollbeleg updaten, successMenge reduzieren
            If Not saveError Then
                ' The target document positions are updated only when every earlier step
                ' succeeded.
                Me.SollbelegUpdate()
            End If

            ' The document status is updated before commit or rollback, with the run's success
            ' flag.
            Me.UpdateBelegStatus(Not saveError, LagerJob.JobHandle, LagerJob.JobHandle)

            '---- transaktionsende
            If Not saveError Then
                If transactionOLLagerbuchung Then
                    ' A failed commit turns the run into a failure; the flag stays set, so the
                    ' Finally block rolls back.
                    If MdeBasicFunctions.TryCommitTrans(Man, Me.Errors) Then
                        transactionOLLagerbuchung = False
                    Else
                        saveError = True
                    End If
                End If
            Else
                If transactionOLLagerbuchung Then
                    Debug.Print("Transaktion wird zurückgerollt (Rollback).")
                    ' On failure the whole transaction is undone, covering the palette sync, the
                    ' bookings and the status updates made so far.
                    Man.MainDevice.GenericConnection.RollbackTransaction()
                    transactionOLLagerbuchung = False
                End If
            End If

            ' This GARRITIX list runs only after the commit, so Cancel marks the run as failed but
            ' cannot undo the bookings already written.
            If Not saveError Then
                Dim contextMdeBuild As New GarritixContextMdeBuildEngine(Me, Errors)
                Me.Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineAfterExecute), contextMdeBuild)
                If contextMdeBuild.Cancel Then
                    saveError = True
                End If

            End If
            Return Not saveError

        Catch ex As Exception
            ' An exception anywhere after BeginTransaction rolls back here; the error is logged
            ' and the method returns False.
            saveError = True
            If transactionOLLagerbuchung Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                transactionOLLagerbuchung = False
            End If
            Tools.LogError(ex, Me.Errors)
            Return False


        Finally

            'rollback falls nötig
            If transactionOLLagerbuchung Then
                ' This catches every path that left the transaction open, for example a commit
                ' that failed.
                saveError = True
                Debug.Print("Transaktion wird zurückgerollt (Rollback).")
                Man.MainDevice.GenericConnection.RollbackTransaction()
                transactionOLLagerbuchung = False
            End If

            ' Runs on every exit, including the early validation return, using the counters
            ' reached so far.
            updateStatusAndProtokoll(saveError, nOK1, nOK2)

            Debug.Print([String].Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", MdeBeleg.Errors.ParentErrorPrefix, TypeName(Me) & "::SaveLagerbuchungen", Not saveError, Me.Errors.NumberOfErrors, Me.Errors.NumberOfWarnings))
        End Try

    End Function

    ''' <summary>
    ''' Writes the protocol entry for the run. Its text is the ok/failed count line followed by the
    ''' summary of all collected errors.
    ''' </summary>
    Private Sub updateStatusAndProtokoll(cancel As Boolean, anzahl1 As Integer, anzahl2 As Integer)
        Dim logText As String = String.Format(My.Resources.LagerbuchungenAnzOkFehler, anzahl1, anzahl2)
        If Me.Errors.Count > 0 Then
            ' The build's errors are copied to the document only when they are separate objects,
            ' so an error is not added twice to the same collection.
            If Not Me.MdeBeleg.Errors Is Me.Errors Then Me.Errors.CopyTo(Me.MdeBeleg.Errors)
        End If
        logText &= ControlChars.NewLine & Me.Errors.GetDescriptionSummary
        ' The job handles are passed only when a LagerJob exists; otherwise Nothing is passed.
        Me.MdeProtokoll.AddItem(Me.MdeBeleg, String.Empty, Decimal.Zero, Decimal.Zero, anzahl1, anzahl2, String.Empty, String.Empty, 0, MdeBeleg.Belegdatum, If(_lagerJob Is Nothing, Nothing, _lagerJob.JobHandle), If(_lagerJob Is Nothing, Nothing, _lagerJob.JobHandle), MdeBeleg.Belegkennzeichen, MdeBeleg.Belegart, logText)
        ' nur falls der (Haupt)Beleg gespeichert wurde, kann sich der status ändern, deshalb nur hier
        If cancel And (Me.MdeBeleg.BelIdELBELOR > 0 Or Me.MdeBeleg.IstVerarbeitet) Then Me.UpdateBelegStatus(Not cancel, If(_lagerJob Is Nothing, Nothing, _lagerJob.JobHandle), If(_lagerJob Is Nothing, Nothing, _lagerJob.JobHandle))
        ' Status and protocol are saved after SaveLagerbuchungen has committed or rolled back, so
        ' these writes are not undone by the rollback.
        Me.SaveBelegStatus()
        Me.MdeProtokoll.Save()
    End Sub
    ''' <summary>
    ''' All checks run even after one fails, so Errors lists every reason the save was refused. The
    ''' engine objects, the MDE storage licence and the scanning device are all checked.
    ''' </summary>
    Private Function validateSave() As Boolean
        Dim cancel As Boolean = False

        If _lagerFunctions Is Nothing Then
            Errors.AppendError(5620, MdeConst.LoadResString(620), False)
            cancel = True
        End If

        If _lagerJob Is Nothing Then
            Errors.AppendError(5621, MdeConst.LoadResString(621), False)
            cancel = True
        End If

        Dim modul As MdeEnum.SECURITY_APPS = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_LAGER

        Dim appName As String = Security.GetSecurityAppName(modul)
        ' The licence and device checks both receive AutoVerarbeiten and write their own errors
        ' into Errors.
        If Not Security.Lizenzpruefung(Man, modul, Nothing, Me.AutoVerarbeiten, Errors) Then cancel = True

        If Not Security.ValidateMdeDevice(Man, modul, MdeBeleg.MachineID, Me.AutoVerarbeiten, Errors) Then cancel = True

        Return Not cancel

    End Function

    ''' <summary>
    ''' Updates palette master data before the bookings are saved, using the document's own movement
    ''' type. Incoming movements and transfers move each scanned palette to the position's storage
    ''' place. Transfers and outgoing movements detach a palette from its parent when the scanned
    ''' parent differs from the stored one. Without a palette manager nothing is done.
    ''' </summary>
    Private Sub SynchronizeParentPaletten()

        'Parentpaletten
        If PalettenManager Is Nothing Then Exit Sub

        'synchronize lagerwirkungen
        For Each mdePos As MdeBelegPosition In Me.MdeBeleg.MdePositionen
            ' Only palette positions are handled here; article positions are booked through
            ' Lagerbuchungen.
            If Not mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Then Continue For
            Dim lpBewegungsArt As New Renlarex.OfficeLine.Wawi.LagerEngine.Lagerbewegungsart(Man, mdePos.Parent.Belegdatum)
            lpBewegungsArt.Bewegungsart = Me.MdeBeleg.Belegkennzeichen
            For Each mdeRef As MdePositionReferenz In mdePos.MdePosReferenzen
                For Each mdeRefPal As MdePositionRefPal In mdeRef.MdePosRefPaletten
                    Dim tagLPKennung As Integer = mdePos.LagerplatzID
                    ' The palette master is looked up by its shipping unit and year as scanned for
                    ' the reference.
                    Dim tagPalette As belnetor.OfficeLine.Integration.Paletten.IPalette = PalettenManager.GetPaletteStamm(mdeRefPal.Versandeinheit, mdeRefPal.Belegjahr)
                    If lpBewegungsArt.IstZugang Then 'sowieso palettenstamm
                        If mdePos.LagerplatzID <> 0 Then
                            tagLPKennung = mdePos.LagerplatzID
                        End If
                        tagPalette.LagerplatzID = tagLPKennung
                    ElseIf lpBewegungsArt.IstUmbuchung Then
                        If mdePos.LagerplatzID <> 0 Then
                            tagLPKennung = mdePos.LagerplatzID
                        End If
                        tagPalette.LagerplatzID = tagLPKennung
                        ' The scanned parent is compared with the stored parent as text; detaching
                        ' happens only when they differ.
                        If tagPalette.HauptPalette.ToString <> mdeRefPal.ToStringGescannt Then
                            PalettenManager.RemovePaletteFromVater(tagPalette)
                        End If
                    ElseIf lpBewegungsArt.IstAbgang Then
                        If tagPalette.HauptPalette.ToString <> mdeRefPal.ToStringGescannt Then
                            PalettenManager.RemovePaletteFromVater(tagPalette)
                        End If
                    End If
                Next
            Next
        Next

    End Sub

End Class
