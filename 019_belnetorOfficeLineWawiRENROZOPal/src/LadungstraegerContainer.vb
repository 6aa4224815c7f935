' Keeps a document's load carriers in three collections, one each for automatic, delivered and
' returned carriers, and binds them either to a Beleg object or to a key of document id, session
' id and machine number. The two Init overloads choose the binding and clear the other one. Load,
' Save and Delete then route to the document variant or the key variant of the data provider and
' SQL commands, so an Init or Load must come first. The automatic collection is rebuilt from the
' document's pallets on each request while the other two persist, and ProcessBuchung turns all
' three into movements of one rental job whose id is kept on the document.
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Settings.OfficeLine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Verleihung
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic


Public Class LadungstraegerContainer

    Implements ILadungstraegerContainer


#Region " Private Const "

    ''' <summary>
    ''' Name of the user field on the document that holds the rental job id; ProcessBuchung writes
    ''' it and DeleteVerleihbuchung reads it to cancel that job.
    ''' </summary>
    Private Const _field_LADUNGSTRAEGER_JOB_ID As String = "USER_LadungstraegerJobID"

    Private Const _table_VKBELEGE As String = "KHKVKBelege"
    Private Const _table_EKBELEGE As String = "KHKEKBelege"

    Private Const _errVerleihJob As Integer = 250200803
    ''' <summary>
    ''' Error number that SaveVerleihbuchung appends to the document's errors when a single movement
    ''' cannot be added to the job.
    ''' </summary>
    Private Const _errVerleihBuchung As Integer = 250200804
    Private Const _nls_ErrVerleihJob As Integer = 250200809
    Private Const _nls_ErrVerleihBuchung As Integer = 25020010

    ''' <summary>Security application id the rental jobs of load carriers are opened with (as 095's carrier bookings).</summary>
    Private Const _securityAppLadungstraeger As Integer = 66

#End Region '/ Private Const

#Region " Public Const "

    Public Const LtVerursacherPrefixAuto As String = "AUTO_"
    Public Const LtVerursacherPrefixManuellLief As String = "MLIEF_"
    Public Const LtVerursacherPrefixManuellRueck As String = "MRUECK_"

#End Region '/ Public Const

#Region " Private Fields "


    ''' <summary>
    ''' When set, the container is bound to this document and Save and Delete take the document
    ''' path; when Nothing, they use _belId, _sessionId and _maschinenNr instead.
    ''' </summary>
    Private _beleg As Beleg
    Private _ltAuto As LadungstraegerCollection
    Private _ltRueck As LadungstraegerCollection
    Private _ltLief As LadungstraegerCollection

    'MÜSSEN GELESEN WERDEN, damit es in der TEACH-MASK funktioniert
    Private _belId As Long
    Private _sessionId As Integer
    Private _maschinenNr As String

#End Region '/ Private Fields

#Region " Internal Properties "

    ''' <summary>
    ''' Returns the field as it stands, without the rebuild that GetLadungstraegerCol performs for
    ''' Auto, so it can hold an older result or the empty collection from the constructor.
    ''' </summary>
    Friend ReadOnly Property LtAuto() As LadungstraegerCollection
        Get

            Return Me._ltAuto

        End Get
    End Property

    Friend ReadOnly Property LtRueck() As LadungstraegerCollection
        Get

            Return Me._ltRueck

        End Get
    End Property

    Friend ReadOnly Property LtLief() As LadungstraegerCollection
        Get

            Return Me._ltLief

        End Get
    End Property

#End Region '/ Internal Properties

#Region " Public Methoden "

    ''' <summary>
    ''' Ladungstraegercollections für Auto-Ladungstraeger
    ''' </summary>
    ''' <param name="man">Mandant</param>
    Private Function GetAutoLadungstraegerCol(ByVal man As Mandant) As LadungstraegerCollection

        ' Without a document there are no pallets to derive carriers from, so the collection is
        ' only created once and then kept.
        If _beleg Is Nothing Then

            If _ltAuto Is Nothing Then

                _ltAuto = New LadungstraegerCollection()
            End If

            Return _ltAuto

        End If

        ' With a document, a new collection is built on every call, so entries added to an earlier
        ' result are dropped, and references callers still hold point to the old object.
        _ltAuto = New LadungstraegerCollection()

        ' Documents whose type and entry mode allow no automatic carriers get the fresh empty
        ' collection.
        If Not BasicFunctions.BelegartMitLadungstraegerAuto(man, _beleg.Kennzeichen, _beleg.Erfassungsart) Then

            Return _ltAuto
        End If

        ' The document's pallets are read and their carriers merged into the new collection, so
        ' the automatic carriers always mirror the current pallets.
        Dim paletten As PalettenCollection = PalettenDataProvider.GetPaletten(man, _beleg, True)

        _ltAuto.Merge(man, paletten.GetLadungstraegerCollection(True))

        Return _ltAuto

    End Function

    ''' <summary>
    ''' Liefert die Ladungsträger anhand von Verursacher zurück
    ''' </summary>
    Public Function GetLadungstraegerCol(ByVal man As Mandant, ByVal verursacher As PalettenEnum.AbfLadungstraegerVerursacher) As LadungstraegerCollection

        ' Lief and Rueck are created lazily and then kept across calls; any other value gets a
        ' throwaway collection, and changes to it are stored nowhere.
        Select Case verursacher

            Case PalettenEnum.AbfLadungstraegerVerursacher.Auto

                Return Me.GetAutoLadungstraegerCol(man)

            Case PalettenEnum.AbfLadungstraegerVerursacher.Lief
                If Me._ltLief Is Nothing Then
                    Me._ltLief = New LadungstraegerCollection
                End If
                Return Me._ltLief

            Case PalettenEnum.AbfLadungstraegerVerursacher.Rueck
                If Me._ltRueck Is Nothing Then
                    Me._ltRueck = New LadungstraegerCollection
                End If
                Return Me._ltRueck

            Case Else

                Return New LadungstraegerCollection()

        End Select

    End Function

    ''' <summary>
    ''' Interface form that returns the same collection typed as the base class.
    ''' </summary>
    Function GetLadungstraegerCol1(ByVal man As Mandant, _
                                       ByVal verursacher As PalettenEnum.AbfLadungstraegerVerursacher) As LadungstraegerCollectionBase Implements ILadungstraegerContainer.GetLadungstraegerCol
        Return Me.GetLadungstraegerCol(man, verursacher)
    End Function

    Public Sub Init(ByVal beleg As Beleg) Implements ILadungstraegerContainer.Init

        If beleg Is Nothing Then
            Throw New ArgumentNullException("Beleg")
        End If

        ' Passing the instance that is already bound returns early, so the key fields are left as
        ' they were set.
        If Object.ReferenceEquals(beleg, Me._beleg) Then
            Return
        End If

        ' Binding to a document resets the key fields, so the key variants of Load, Save and
        ' Delete cannot act on an old key.
        Me._beleg = beleg
        Me._belId = 0L
        Me._sessionId = 0
        Me._maschinenNr = String.Empty

    End Sub

    Public Sub Init(ByVal belid As Long, ByVal sessionId As Integer, ByVal machinenNr As String) Implements ILadungstraegerContainer.Init

        ' Same id, same session and a machine number that differs only in case (e.g. "M01" and
        ' "m01") count as the same key, and the call changes nothing.
        If Object.Equals(belid, Me._belId) AndAlso _
            Object.Equals(sessionId, Me._sessionId) AndAlso _
            String.Equals(machinenNr, Me._maschinenNr, StringComparison.InvariantCultureIgnoreCase) Then
            Return
        End If

        Me._belId = belid
        Me._sessionId = sessionId
        Me._maschinenNr = machinenNr
        ' Dropping the document sends Save and Delete to the key variants.
        Me._beleg = Nothing

    End Sub

    Public Function Load(ByVal man As Mandant, _
                         ByVal beleg As Beleg) As Boolean

        Try

            ' A missing document gives False before Init, so the binding and the collections stay
            ' unchanged.
            If beleg Is Nothing Then
                Return False
            End If

            Me.Init(beleg)

            ' New collections are made before loading, so the provider fills empty ones and no
            ' earlier entries mix with the loaded ones.
            Me._ltAuto = New LadungstraegerCollection
            Me._ltRueck = New LadungstraegerCollection()
            Me._ltLief = New LadungstraegerCollection()

            'Container eines Belegs laden
            LadungstraegerBaseDataProvider.LoadBelegLadungstraegerContainer(man, Me, Me._beleg)

            Return True

        Catch ex As Exception

            Dim errMessage As String
            If ConfigurationService.CommonSettings.IsDebugMode Then
                errMessage = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errMessage = ex.Message
            End If

            ' The error goes to the document with number 25020, including the stack trace in debug
            ' mode; the Catch has no Return, so the function yields its default False.
            beleg.Errors.AppendError(25020, errMessage)

        Finally

        End Try
    End Function

    Public Function Load(ByVal man As Mandant, _
                         ByVal belId As Long, _
                         ByVal sessionID As Integer, _
                         ByVal maschinenNr As String) As Boolean Implements ILadungstraegerContainer.Load
        Try

            ' Init runs before the checks, so a zero id or an empty machine number still rebinds
            ' the container to that key and clears the document, but returns False without
            ' loading.
            Me.Init(belId, sessionID, maschinenNr)

            If Me._belId = 0 Then

                Return False
            End If

            If String.IsNullOrEmpty(maschinenNr) Then

                Return False
            End If

            Me._ltAuto = New LadungstraegerCollection
            Me._ltRueck = New LadungstraegerCollection()
            Me._ltLief = New LadungstraegerCollection()

            'Container eines Belegs laden
            LadungstraegerBaseDataProvider.LoadMdeBelegLadungstraegerContainer(man, _
                                                                               Me, _
                                                                               Me._belId, _
                                                                               Me._sessionId, _
                                                                               Me._maschinenNr)
            Return True
        Catch ex As Exception

            ' Unlike the document overload, this one passes the exception on to the caller instead
            ' of recording it.
            Throw
        Finally

        End Try
    End Function

    Public Function Save(ByVal man As Mandant, ByVal errors As ApplicationStateInfo) As Boolean Implements ILadungstraegerContainer.Save

        Try

            ' When no error object is passed, a local one is made so the Catch can append to it;
            ' the caller then sees only the False result.
            If errors Is Nothing Then
                errors = New ApplicationStateInfo()
            End If

            ' The route follows the current binding, so the container must have been bound through
            ' Init or Load before saving.
            If Me._beleg IsNot Nothing Then

                LadungstraegerBaseDataProvider.SaveBelegLadungstraegerContainer(man, _
                                                                                Me, _
                                                                                Me._beleg)
            Else

                LadungstraegerBaseDataProvider.SaveMdeBelegLadungstraegerContainer(man, _
                                                                                   Me, _
                                                                                   Me._belId, _
                                                                                   Me._sessionId, _
                                                                                   Me._maschinenNr)

            End If
            Return True
        Catch ex As Exception

            Dim errMessage As String
            If ConfigurationService.CommonSettings.IsDebugMode Then
                errMessage = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errMessage = ex.Message
            End If

            ' Save reports failure through the errors object with number 25020 and False, never by
            ' throwing.
            errors.AppendError(25020, errMessage)

            Return False

        End Try

    End Function

    Public Function Delete(ByVal man As Mandant, ByVal errors As ApplicationStateInfo) As Boolean

        Try

            If errors Is Nothing Then
                errors = New ApplicationStateInfo()
            End If

            ' The rental job is cancelled before the container rows are deleted, and only for a
            ' document binding; an exception from it, e.g. a missing Mandant, lands in the Catch
            ' and gives False.
            If Me._beleg IsNot Nothing Then
                Me.DeleteVerleihbuchung(man, Me._beleg)
            End If

            If Me._beleg IsNot Nothing Then

                SqlPaletten.BelegLadungstraegerContainerDeleteCommand(man, Me._beleg).ExecuteNonQuery()
            Else

                SqlPaletten.MdeBelegLadungstraegerContainerDeleteCommand(man, _
                                                                         Me._belId, _
                                                                         Me._sessionId, _
                                                                         Me._maschinenNr).ExecuteNonQuery()
            End If

            Return True
        Catch ex As Exception

            Dim errMessage As String
            If ConfigurationService.CommonSettings.IsDebugMode Then
                errMessage = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                errMessage = ex.Message
            End If

            errors.AppendError(25020, errMessage)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Kopiert die Werte vom ergebenen Container in die Werte des Instanz
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="sourceContainer">Quell-Container</param>
    Public Sub CopyValues(ByVal man As Mandant, ByVal sourceContainer As LadungstraegerContainer)

        ' The source's automatic collection is read through GetLadungstraegerCol, so a source
        ' bound to a document has it rebuilt from its pallets before the values are copied.
        Me._ltAuto = New LadungstraegerCollection()
        Me._ltAuto.CopyValues(sourceContainer.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Auto))

        ' The document reference itself is shared, not copied, so both containers then act on the
        ' same Beleg.
        Me._beleg = sourceContainer._beleg

        Me._sessionId = sourceContainer._sessionId
        Me._maschinenNr = sourceContainer._maschinenNr
        Me._belId = sourceContainer._belId

        Me._ltRueck = New LadungstraegerCollection()
        Me._ltRueck.CopyValues(sourceContainer.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Rueck))

        Me._ltLief = New LadungstraegerCollection()
        Me._ltLief.CopyValues(sourceContainer.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Lief))

    End Sub

    Sub CopyValues(ByVal man As Mandant, ByVal sourceContainer As ILadungstraegerContainer) Implements ILadungstraegerContainer.CopyValues

        ' DirectCast throws InvalidCastException when the source is another implementation of the
        ' interface.
        Me.CopyValues(man, DirectCast(sourceContainer, LadungstraegerContainer))

    End Sub

    Public Function Equal(ByVal man As Mandant, ByVal ltcOntainer As LadungstraegerContainer) As Boolean

        Dim bEqual As Boolean = False

        ' The same instance is equal at once; otherwise a Nothing argument raises
        ' NullReferenceException at the first comparison.
        If Me Is ltcOntainer Then

            bEqual = True
        Else

            ' This container's fields are compared with the other's GetLadungstraegerCol results,
            ' so only the other side's automatic collection is rebuilt; the checks go Auto, Lief,
            ' Rueck and stop with False at the first difference.
            If Not Me._ltAuto.Equals(ltcOntainer.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Auto)) Then

                Return bEqual
            End If

            If Not Me._ltLief.Equals(ltcOntainer.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Lief)) Then

                Return bEqual
            End If

            If Not Me._ltRueck.Equals(ltcOntainer.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Rueck)) Then

                Return bEqual
            End If

            bEqual = True

        End If

        Return bEqual

    End Function

    ''' <summary>
    ''' Books the document's load carriers as movements of one job of the rental engine (135), when its document type
    ''' has a rental movement type with an effect: the document's earlier job is taken back first, the new job id goes
    ''' to the document (USER_LadungstraegerJobID, which DeleteVerleihbuchung cancels) and each movement id to its
    ''' carrier; automatic and delivered carriers count positive, returned ones negative. Errors go to beleg.Errors.
    ''' </summary>
    Public Sub ProcessBuchung(ByVal man As Mandant, ByVal beleg As Beleg)

        ' Kennung 0 means the document type has no rental movement type, so nothing is booked and
        ' the earlier job is kept.
        Dim kennung As Short = CShort(Verleihung.BasicFunctions.BelegartGetVerleihbewegungsArtKennung(man, beleg.Kennzeichen))
        If kennung = 0 Then Return
        Dim bewegungsart As Verleihung.Verleihbewegungsart = New Verleihung.Verleihbewegungsarten().VerleihbewegungsArt(man, kennung)
        ' A movement type that is missing or has Wirkung 0 also ends the booking before anything
        ' is cancelled.
        If bewegungsart Is Nothing OrElse bewegungsart.Wirkung = 0 Then Return

        ' The earlier job is cancelled before a new one starts, so the document keeps only one
        ' job.
        Me.DeleteVerleihbuchung(man, beleg)

        Dim vbs As New Verleihung.Verleihbuchungen
        Dim jobId As Integer = vbs.AbfVerleihbuchungJobInit(man, bewegungsart.Kennung, beleg.Belegdatum, beleg.BelegnummerFormatiert, Nothing,
                                                            0, _securityAppLadungstraeger, Nothing, beleg.Errors, True)
        ' The id is stored even when it is 0, so a failed job start clears the stored id and a
        ' later DeleteVerleihbuchung has nothing to cancel.
        beleg.UserProperty(_field_LADUNGSTRAEGER_JOB_ID) = jobId
        If jobId = 0 Then Return

        ' The automatic carriers come through GetLadungstraegerCol, so they are rebuilt from the
        ' pallets; the sign makes, e.g., 5 returned carriers a movement of -5 and 5 delivered ones
        ' +5.
        For Each lt As Ladungstraeger In Me.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Auto)
            Me.SaveVerleihbuchung(man, beleg, vbs, jobId, bewegungsart.Kennung, lt, 1)
        Next
        For Each lt As Ladungstraeger In Me.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Lief)
            Me.SaveVerleihbuchung(man, beleg, vbs, jobId, bewegungsart.Kennung, lt, 1)
        Next
        For Each lt As Ladungstraeger In Me.GetLadungstraegerCol(man, PalettenEnum.AbfLadungstraegerVerursacher.Rueck)
            Me.SaveVerleihbuchung(man, beleg, vbs, jobId, bewegungsart.Kennung, lt, -1)
        Next

    End Sub

    ' One carrier line (with an article and a count) as a movement of the job, recipient the document's account.
    Private Sub SaveVerleihbuchung(ByVal man As Mandant, ByVal beleg As Beleg, ByVal vbs As Verleihung.Verleihbuchungen, ByVal jobId As Integer,
                                   ByVal kennung As Short, ByVal lt As Ladungstraeger, ByVal vorzeichen As Integer)

        ' Lines without an article or with a count of 0 or less create no movement, and their
        ' BuchungID stays as it was.
        If String.IsNullOrWhiteSpace(lt.Artikelnummer) OrElse lt.Anzahl <= 0 Then Return

        Dim vb As New Verleihung.Verleihbuchung
        vb.Job = jobId
        vb.Kennung = kennung
        vb.dtBewegungsdatum = beleg.Belegdatum
        vb.Referenz = beleg.BelegnummerFormatiert
        vb.Artikelnummer = lt.Artikelnummer
        vb.Empfaenger = beleg.A0Konto
        ' The count times the sign gives the base quantity, e.g. Anzahl 3 with vorzeichen -1 books
        ' -3.
        vb.MengeBasis = lt.Anzahl * vorzeichen
        vb.Online = True
        vb.CancelOnError = False
        ' A rejected line adds an error with the carrier's Kennzeichen and the engine messages,
        ' keeps its old BuchungID, and the caller's loop goes on with the next carrier.
        If Not vbs.AbfVerleihbuchungJobAddItem(man, vb) Then
            beleg.Errors.AppendError(_errVerleihBuchung, String.Format("Pos.{0} {1}", lt.Kennzeichen, vb.Meldungen))
            Return
        End If
        ' The new movement id is stored on the carrier, linking the line to its booking.
        lt.BuchungID = vb.IDNeu

    End Sub

#End Region '/ Public Methode

#Region " Konstruktoren "

    ''' <summary>
    ''' All three collections exist from construction on, so LtAuto, LtLief, LtRueck and Equal never
    ''' see Nothing before a Load.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        Me._ltAuto = New LadungstraegerCollection
        Me._ltLief = New LadungstraegerCollection
        Me._ltRueck = New LadungstraegerCollection

    End Sub

#End Region '/ Konstruktoren

#Region " Interne Methode "

#End Region '/ Interne Methode

#Region " Nicht implementierte Interfaces "

    Public Sub SetStatusFromString(man As Mandant, status As String)
        ' Always throws NotSupportedException; no status is read from the string.
        Throw New NotSupportedException("SetStatusFromString")
    End Sub

#End Region

#Region " Private Methods "

    Private Sub DeleteVerleihbuchung(ByVal man As Mandant,
                                     ByVal beleg As Beleg)

        ' The argument checks sit outside the Try, and the Catch only rethrows anyway, so both
        ' errors reach the caller unchanged.
        If beleg Is Nothing Then Throw New ArgumentNullException("beleg")
        If man Is Nothing Then Throw New ArgumentNullException("man")

        Try

            'Keine Löschung beim Anlegen eines Beleg
            If beleg.Erfassungsart = Erfassungsart.Any Then Return

            ' CType converts the stored user property; 0 means no job was recorded, so there is
            ' nothing to cancel.
            Dim jobId As Integer = CType(beleg.UserProperty(_field_LADUNGSTRAEGER_JOB_ID), Integer)

            If jobId = 0 Then Return

            Dim vbs As New Verleihung.Verleihbuchungen
            ' Failure details are written to beleg.Errors, and the method returns normally either
            ' way, so the caller gets no result from the cancellation.
            If Not vbs.AbfVerleihbuchungJobDelete(man,
                                                jobId,
                                                False,
                                                beleg.Errors) Then Return

        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region '/ Private Methode

#Region " Load Methods für andere Typs "

    ''' <summary>
    ''' Stores this container in the document's GARRITIX properties under the container key,
    ''' replacing any other object there; the bag is created if missing.
    ''' </summary>
    Public Sub Add2Beleg(ByRef beleg As Beleg)

        If beleg.GarritixProperties Is Nothing Then
            beleg.GarritixProperties = New ParameterBag
        End If

        ' The key resolves to the container key of the document bag, the same one named in
        ' Constants.
        Dim garritixName As String = Constants.GarritixProperties.BelegGarritixProperties.LadungstraegerContainer

        ' Both branches store this container, so after the call the key always holds Me, and a
        ' second call with the same instance changes nothing.
        If Not beleg.GarritixProperties.ExistParameter(garritixName) Then
            beleg.GarritixProperties.ObjectValues(garritixName) = Me
        ElseIf Not Object.ReferenceEquals(beleg.GarritixProperties.ObjectValues(garritixName), Me) Then
            beleg.GarritixProperties.ObjectValues(garritixName) = Me

        End If

    End Sub

#End Region '/ Load Methods für andere Typs

End Class '/ LadungstraegerContainer
