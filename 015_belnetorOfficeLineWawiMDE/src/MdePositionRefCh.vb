' Holds one batch entry (Charge, Verfallsdatum, Menge) of a reference position together with its
' composite key and its child analyses, and writes it to or deletes it from table
' abaMdeBelegePositionenReferenzCh. The key properties mark the object dirty and push each new key
' value down to every analysis, so children always carry the same key as their batch. Initialize
' must supply the Mandant before Save, Delete or addMdePositionChargeAnalyse are used, because all
' three read it. ReadKeys fills the key from a data reader without touching the dirty flag. Errors
' are gathered in a message object chained to the parent's messages.
Imports belnetor.OfficeLine.Integration

Public Class MdePositionRefCh
    Implements IDisposable

    Private Const _modulname As String = "MdePositionRefCh"

#Region "Member"

    ''' <summary>
    ''' Mandant set by Initialize; it supplies the database connection for Save and Delete and is
    ''' passed to every analysis created here.
    ''' </summary>
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _parent As MdePositionReferenz
    Private _machineID As String = String.Empty
    Private _sessionId As Integer
    Private _mdeBelID As Long
    Private _aenderungsNummer As Integer
    Private _mdeBelPosId As Integer
    Private _mdeBelPosChId As Integer
    Private _referenzBelPosId As Integer
    Private _referenzBelPosStId As Integer
    Private _charge As String = String.Empty
    Private _verfallsdatum As Date = Date.MinValue
    Private _menge As Decimal
    ''' <summary>
    ''' Child analyses, created on first access through MdePosRefChargenAnalysen; every key setter
    ''' loops over this collection, so setting a key also creates it.
    ''' </summary>
    Private _mdePosRefChargenAnalysen As MdePosRefChargenAnalysen
    Private _rowGuid As String = String.Empty
    ''' <summary>
    ''' Created on first read of Errors and linked to the parent's messages at that moment;
    ''' CopyValues and the exception handlers in this class log into it.
    ''' </summary>
    Private _errors As MDEApplicationStateInfo
    ''' <summary>
    ''' Set by every changing setter, reset only by Save, Clear or the Dirty setter; ReadKeys and
    ''' the direct field writes in Clear and CopyValues leave it untouched.
    ''' </summary>
    Private _dirty As Boolean
    Private _garritixProperties As Renlarex.OfficeLine.Shared.ParameterBag

#End Region

#Region "Eigenschaften"

    ''' <summary>
    ''' Unlike the other setters, this one sets the dirty flag even when the same parent is assigned
    ''' again.
    ''' </summary>
    Public Property Parent() As MdePositionReferenz
        Get
            Return _parent
        End Get
        Set(ByVal value As MdePositionReferenz)
            _parent = value
            _dirty = True
        End Set
    End Property

    Public Property MachineID() As String
        Get
            Return _machineID
        End Get
        Set(ByVal value As String)
            If Not Equals(value, _machineID) Then
                _machineID = value
                _dirty = True

                ' Aenderungsinfos an Unterdokumente melden
                For Each Analyse As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                    Analyse.MachineID = value
                Next
            End If
        End Set
    End Property

    Public Property sessionId() As Integer
        Get
            Return _sessionId
        End Get
        Set(ByVal value As Integer)
            If Not Equals(value, _sessionId) Then
                _sessionId = value
                _dirty = True

                ' Aenderungsinfos an Unterdokumente melden
                For Each Analyse As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                    Analyse.sessionId = value
                Next
            End If
        End Set
    End Property

    Public Property MdeBelID() As Long
        Get
            Return _mdeBelID
        End Get
        Set(ByVal value As Long)
            If Not Equals(value, _mdeBelID) Then
                _mdeBelID = value
                _dirty = True

                ' Aenderungsinfos an Unterdokumente melden
                For Each Analyse As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                    Analyse.MdeBelID = value
                Next
            End If
        End Set
    End Property

    Public Property MdeBelPosId() As Integer
        Get
            Return _mdeBelPosId
        End Get
        Set(ByVal value As Integer)
            If Not Equals(value, _mdeBelPosId) Then
                _mdeBelPosId = value
                _dirty = True

                ' Aenderungsinfos an Unterdokumente melden
                For Each Analyse As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                    Analyse.MdeBelPosId = value
                Next
            End If
        End Set
    End Property

    Public Property MdeBelPosChID() As Integer
        Get
            Return _mdeBelPosChId
        End Get
        Set(ByVal value As Integer)
            If Not Equals(value, _mdeBelPosChId) Then
                _mdeBelPosChId = value
                _dirty = True

                ' Aenderungsinfos an Unterdokumente melden
                For Each Analyse As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                    Analyse.MdeBelPosChID = value
                Next
            End If
        End Set
    End Property

    Public Property ReferenzBelPosId() As Integer
        Get
            Return _referenzBelPosId
        End Get
        Set(ByVal value As Integer)
            If Not Equals(value, _referenzBelPosId) Then
                _referenzBelPosId = value
                _dirty = True

                ' Aenderungsinfos an Unterdokumente melden
                For Each Analyse As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                    Analyse.ReferenzBelPosId = value
                Next
            End If
        End Set
    End Property

    Public Property ReferenzBelPosStId() As Integer
        Get
            Return _referenzBelPosStId
        End Get
        Set(ByVal value As Integer)
            If Not Equals(value, _referenzBelPosStId) Then
                _referenzBelPosStId = value
                _dirty = True

                ' Aenderungsinfos an Unterdokumente melden
                For Each Analyse As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                    Analyse.ReferenzBelPosStId = value
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writing the flag also overwrites the flag of every analysis, so setting False here marks the
    ''' whole subtree as unchanged.
    ''' </summary>
    Public Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal value As Boolean)
            _dirty = value
            ' Aenderungsinfos an Unterdokumente melden
            For Each Analyse As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                Analyse.Dirty = value
            Next
        End Set
    End Property

    Public Property AenderungsNummer() As Integer
        Get
            Return _aenderungsNummer
        End Get

        Friend Set(ByVal value As Integer)
            If Not Equals(value, _aenderungsNummer) Then
                _dirty = True
                _aenderungsNummer = value
                ' Aenderungsinfos an Unterdokumente melden
                For Each Analyse As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                    Analyse.AenderungsNummer = value
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Charge, Verfallsdatum, Menge and RowGuid belong to the batch only and are not passed to the
    ''' analyses.
    ''' </summary>
    Public Property Charge() As String
        Get
            Return _charge
        End Get
        Set(ByVal value As String)
            If Not Equals(value, _charge) Then
                _charge = value
                _dirty = True
            End If
        End Set
    End Property

    Public Property Verfallsdatum() As Date
        Get
            Return _verfallsdatum
        End Get
        Set(ByVal value As Date)
            If Not Equals(value, _verfallsdatum) Then
                _verfallsdatum = value
                _dirty = True
            End If
        End Set
    End Property

    Public Property Menge() As Decimal
        Get
            Return _menge
        End Get
        Set(ByVal value As Decimal)
            If Not Equals(value, _menge) Then
                _menge = value
                _dirty = True
            End If
        End Set
    End Property

    Public Property RowGuid() As String
        Get
            Return _rowGuid
        End Get
        Set(ByVal value As String)
            If Not Equals(value, _rowGuid) Then
                _rowGuid = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Created empty on first access; never Nothing for callers.
    ''' </summary>
    Public ReadOnly Property GarritixProperties() As Renlarex.OfficeLine.Shared.ParameterBag
        Get
            If _garritixProperties Is Nothing Then
                _garritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag
            End If
            Return _garritixProperties
        End Get
    End Property

    ''' <summary>
    ''' Die Meldungen für dieses Objekt.
    ''' </summary>
    Public ReadOnly Property Errors() As MDEApplicationStateInfo
        Get
            ' The parent link and the label text "Charge <value>" are fixed on the first read, so
            ' Parent and Charge should be set before anything touches Errors; later changes to
            ' either do not reach the message object.
            Dim pa As MDEApplicationStateInfo = Nothing
            If _errors Is Nothing Then
                If Parent IsNot Nothing Then pa = Parent.Errors
                _errors = New MDEApplicationStateInfo(pa, String.Format("Charge {0}", Charge))
            End If
            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' True when at least one error is recorded; reading it creates the message object if needed.
    ''' </summary>
    Public ReadOnly Property istFehler() As Boolean
        Get
            Return (Errors.NumberOfErrors > 0)
        End Get
    End Property
    Public ReadOnly Property istWarnung() As Boolean
        Get
            Return (Errors.NumberOfWarnings > 0)
        End Get
    End Property
    ''' <summary>
    ''' Joins the warning descriptions with del between them, e.g. warnings "A" and "B" give "A"
    ''' &amp; CrLf &amp; "B"; with no warnings the result is an empty string.
    ''' </summary>
    Public ReadOnly Property Warnungen(Optional ByVal del As String = ControlChars.CrLf) As String
        Get
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim a As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem
            For Each a In Errors.Warnings
                If sb.Length > 0 Then sb.Append(del)
                sb.Append(a.Description)
            Next
            Return sb.ToString
        End Get
    End Property

#Region "Kindobjekte"

    Public ReadOnly Property MdePosRefChargenAnalysen() As MdePosRefChargenAnalysen
        Get
            If _mdePosRefChargenAnalysen Is Nothing Then
                _mdePosRefChargenAnalysen = New MdePosRefChargenAnalysen
            End If
            Return _mdePosRefChargenAnalysen
        End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Only stores the Mandant; it does not load anything and the handler rethrows unchanged.
    ''' </summary>
    Public Function Initialize(man As Renlarex.OfficeLine.Engine.Mandant) As Boolean

        Try
            _man = man
            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same joining as Warnungen but over the error items; ChekFieldSize passes this text on to
    ''' OverFieldSize.
    ''' </summary>
    Public ReadOnly Property Fehler(Optional ByVal del As String = ControlChars.CrLf) As String
        Get
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim a As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem
            For Each a In Errors.Errors
                If sb.Length > 0 Then sb.Append(del)
                sb.Append(a.Description)
            Next
            Return sb.ToString
        End Get
    End Property

    Public Function Save(ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, aenderungsNummer As Integer) As Boolean

        ' Save assigns a key only when none is set. A zero or negative MdeBelPosChId is
        ' replaced by a new number from GetBelnetorTan for table
        ' abaMdeBelegePositionenReferenzCh. It goes through the property rather than the
        ' field, so every analysis receives the new key before the save command runs.
        If _mdeBelPosChId <= 0 Then
            MdeBelPosChID = Integration.BasicFunctions.GetBelnetorTan(_man, "abaMdeBelegePositionenReferenzCh", 1)
        End If

        ' Only archive rows carry a change number; going through the property marks the object
        ' dirty and copies the number to every analysis.
        If lSaveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Me.AenderungsNummer = aenderungsNummer
        End If

        ' Writes this row only; the analyses are not saved here and must be saved by the caller.
        ' Exceptions from the command are not caught, so the dirty flag stays set when the write
        ' fails.
        SqlMdeBelegPositionReferenzCh.SaveCommand(_man, Me, lSaveMode).ExecuteNonQuery()

        ' Only this object's own flag is reset; the analyses keep their flags.
        _dirty = False
        Return True
    End Function

    Public Function Load(ByVal machId As String, ByVal sessionId As Integer, ByVal belegID As Long, ByVal belPosID As Integer, ByVal mdeBelPosChID As Integer, ByVal referenzBelPosId As Integer, ByVal referenzBelPosStId As Integer, ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As Boolean
        ' Always throws; loading is done by
        ' MdeBelegPositionReferenzChDataProvider.LoadMdeBelPosRefChargen.
        Throw New NotSupportedException("Load ist veraltet. MdeBelegPositionReferenzChDataProvider.LoadMdeBelPosRefChargen() verwenden.")
    End Function

    ''' <summary>
    ''' Writes the fields directly, so a freshly read object stays clean and the analyses do not
    ''' receive the keys. AenderungsNr is read only in archive mode because only those rows carry
    ''' it.
    ''' </summary>
    Friend Function ReadKeys(ByVal reader As Renlarex.OfficeLine.Data.IGenericReader, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Boolean
        _machineID = reader.GetString("MachineID")
        _sessionId = reader.GetInt32("SessionID")
        _mdeBelID = reader.GetInt64("MdeBelID")
        _mdeBelPosId = reader.GetInt32("MdeBelPosID")
        _mdeBelPosChId = reader.GetInt32("MdeBelPosChID")
        _referenzBelPosId = reader.GetInt32("ReferenzBelPosID")
        _referenzBelPosStId = reader.GetInt32("ReferenzBelPosStID")
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            _aenderungsNummer = reader.GetInt32("AenderungsNr")
        End If
    End Function

    Public Sub Clear()
        ' Exceptions are not rethrown but recorded in Errors, so callers must check istFehler.
        Try
            ' Löschen wird an Kindobjekte weitergeleitet
            For Each del As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
                del.Clear()
            Next

            ' Fields are reset without the setters to avoid marking the object dirty or pushing
            ' zero keys to the analyses; AenderungsNummer and the analysis collection itself are
            ' kept.
            _machineID = String.Empty
            _sessionId = 0
            _mdeBelID = 0
            _mdeBelPosId = 0
            _mdeBelPosChId = 0
            _referenzBelPosId = 0
            _referenzBelPosStId = 0

            _charge = String.Empty
            _verfallsdatum = Date.MinValue
            _menge = 0
            _rowGuid = String.Empty

            Errors.Clear()
            _dirty = False

        Catch ex As Exception
            LogError(ex, Errors)
        End Try

    End Sub

    Public Sub ClearFehler()
        Errors.Clear()
        ' Clearing messages counts as a change, unlike Clear, which leaves the object clean.
        _dirty = True
    End Sub

    Public Function Delete() As Boolean

        ' Analyses are deleted before their parent row, in collection order.
        For Each pos As MdePositionRefChAnalyse In MdePosRefChargenAnalysen
            pos.Delete()
        Next

        Dim cmdText As String
        cmdText = "DELETE FROM abaMdeBelegePositionenReferenzCh "
        ' The WHERE clause matches the Mandant plus all seven key columns; MachineID is the only
        ' text value and is quoted through ToSqlString, the numbers are concatenated as they are.
        cmdText = cmdText & " WHERE (Mandant = " & _man.Id & ")"
        cmdText = cmdText & " AND (MachineID = " & Renlarex.Core.Tools.SqlStrings.ToSqlString(_machineID) & ")"
        cmdText = cmdText & " AND (SessionId = " & _sessionId & ")"
        cmdText = cmdText & " AND (MdeBelID = " & _mdeBelID & ")"
        cmdText = cmdText & " AND (MdeBelPosId = " & _mdeBelPosId & ")"
        cmdText = cmdText & " AND (MdeBelPosCHID = " & _mdeBelPosChId & ")"
        cmdText = cmdText & " AND (ReferenzBelPosId = " & _referenzBelPosId & ")"
        cmdText = cmdText & " AND (ReferenzBelPosStId = " & _referenzBelPosStId & ")"
        ' Runs directly on the Mandant's connection, without a transaction of its own; Delete does
        ' not remove the analyses from the collection.
        _man.MainDevice.GenericConnection.ExecuteNonQuery(cmdText)

        Return True

    End Function

    Public Sub CopyValues(sourceCh As MdePositionRefCh, onlyInfos As Boolean)

        Try
            ' With onlyInfos True the key columns MachineID through MdeBelPosChID and RowGuid are
            ' kept, so the content of another batch can be taken over without moving this one to a
            ' new key.
            If sourceCh Is Nothing Then Exit Sub
            Dim quellePosCh As MdePositionRefCh = sourceCh

            If (Not onlyInfos) Then
                ' An empty source RowGuid does not overwrite an existing one here.
                If (Not Renlarex.Core.Tools.Info.IsNullOrEmpty(quellePosCh.RowGuid)) Then
                    RowGuid = quellePosCh.RowGuid
                End If
                MachineID = quellePosCh.MachineID
                sessionId = quellePosCh.sessionId
                MdeBelID = quellePosCh.MdeBelID
                MdeBelPosId = quellePosCh.MdeBelPosId
                MdeBelPosChID = quellePosCh.MdeBelPosChID
            End If

            ReferenzBelPosId = quellePosCh.ReferenzBelPosId
            ReferenzBelPosStId = quellePosCh.ReferenzBelPosStId
            ' Written to the field, so unlike the setters above this neither marks the object
            ' dirty nor reaches the analyses.
            _aenderungsNummer = quellePosCh.AenderungsNummer

            Menge = quellePosCh.Menge
            Charge = quellePosCh.Charge
            Verfallsdatum = quellePosCh.Verfallsdatum
            ' Messages from the source are copied into this object's Errors in addition to the
            ' ones already present.
            quellePosCh.Errors.CopyTo(Errors)

            If sourceCh.MdePosRefChargenAnalysen IsNot Nothing Then
                ' Zu kopierende Analysen durchlaufen
                For i As Integer = 0 To sourceCh.MdePosRefChargenAnalysen.Count - 1
                    ' Analyses are appended, not matched: each source analysis creates a new child
                    ' with the same AnalyseID and this object's current key, so calling CopyValues
                    ' twice doubles the analyses.
                    Dim zielAnalyse As MdePositionRefChAnalyse = addMdePositionChargeAnalyse(sourceCh.MdePosRefChargenAnalysen(i).AnalyseID)
                    zielAnalyse.CopyValues(sourceCh.MdePosRefChargenAnalysen(i), onlyInfos)
                Next
            End If

        Catch ex As Exception
            LogError(ex, Errors)
        End Try

    End Sub

    Public Function Equal(posRefCh As MdePositionRefCh) As Boolean
        Try

            ' Nothing as argument makes the function return False; an exception also ends in the
            ' handler and returns False.
            If posRefCh Is Nothing Then Exit Function
            If (Me Is posRefCh) Then
                Return True
            End If

            Dim quellePosChRef As MdePositionRefCh = posRefCh
            Dim istGleich As Boolean = True

            ' Keys, Menge, Charge and Verfallsdatum decide equality; RowGuid, AenderungsNummer and
            ' the messages are not compared.
            istGleich = istGleich And String.Equals(MachineID, quellePosChRef.MachineID)
            istGleich = istGleich And Object.Equals(sessionId, quellePosChRef.sessionId)
            istGleich = istGleich And Object.Equals(MdeBelID, quellePosChRef.MdeBelID)
            istGleich = istGleich And Object.Equals(MdeBelPosId, quellePosChRef.MdeBelPosId)
            istGleich = istGleich And Object.Equals(ReferenzBelPosId, quellePosChRef.ReferenzBelPosId)
            istGleich = istGleich And Object.Equals(ReferenzBelPosStId, quellePosChRef.ReferenzBelPosStId)

            istGleich = istGleich And Object.Equals(MdeBelPosChID, quellePosChRef.MdeBelPosChID)
            istGleich = istGleich And Decimal.Equals(Menge, quellePosChRef.Menge)
            istGleich = istGleich And String.Equals(Charge, quellePosChRef.Charge)
            istGleich = istGleich And Date.Equals(Verfallsdatum, quellePosChRef.Verfallsdatum)

            ' Gleichheit der Analysen wird geprüft
            If Me.MdePosRefChargenAnalysen.Count <> posRefCh.MdePosRefChargenAnalysen.Count Then Return False
            ' Analyses are compared by position, so the same analyses in a different order count
            ' as unequal.
            For i As Integer = 0 To posRefCh.MdePosRefChargenAnalysen.Count - 1
                Dim quellePosAnalyse As MdePositionRefChAnalyse = posRefCh.MdePosRefChargenAnalysen(i)
                Dim zielPosAnalyse As MdePositionRefChAnalyse = Me.MdePosRefChargenAnalysen(i)

                istGleich = istGleich And zielPosAnalyse.Equal(quellePosAnalyse)
                If istGleich = False Then
                    Return False
                End If
            Next

            Return istGleich

        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Function

    Public Sub SetParent(parent As MdePositionReferenz)
        ' Goes through the Parent property and so marks the object dirty.
        Me.Parent = parent
    End Sub

    ''' <summary>
    ''' Only Charge and Menge are carried over; Verfallsdatum and the analyses are not part of the
    ''' stock entry.
    ''' </summary>
    Public Function ToChargenEintrag() As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag

        Dim eintrag As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag

        eintrag.Charge = Me.Charge
        eintrag.Menge = Me.Menge

        Return eintrag

    End Function

    Public Function addMdePositionChargeAnalyse(ByVal analyseID As Integer) As MdePositionRefChAnalyse
        Dim analyseCh As MdePositionRefChAnalyse
        Try

            ' The new analysis gets the current key of this object; later key changes reach it
            ' through the setters above.
            analyseCh = New MdePositionRefChAnalyse
            With analyseCh
                .Initialize(_man)
                .Parent = Me
                .MachineID = Me.MachineID
                .sessionId = Me.sessionId
                .MdeBelID = Me.MdeBelID
                .MdeBelPosId = Me.MdeBelPosId
                .ReferenzBelPosId = Me.ReferenzBelPosId
                .ReferenzBelPosStId = Me.ReferenzBelPosStId
                .MdeBelPosChID = Me.MdeBelPosChID
                .AnalyseID = analyseID
            End With
            Me.MdePosRefChargenAnalysen.Add(analyseCh)
            Return analyseCh
        Catch ex As Exception
            ' On failure the error is logged into Errors and Nothing is returned, so callers such
            ' as CopyValues must handle a missing analysis.
            LogError(ex, Errors)
            Return Nothing
        End Try

    End Function

    Private Function ChekFieldSize(tableName As String) As Boolean
        Dim _CopyFrom As String = String.Empty
        ' Returns True only when OverFieldSize returns False; when it returns True, the empty Then
        ' branch falls through to Err_Exit, and any raised error also lands there, both giving
        ' False. The joined error text is checked against column MdeFehler of tableName.
        ChekFieldSize = True
        On Error GoTo Err_Exit
        If OverFieldSize(_man, tableName, "MdeFehler", Fehler(), _CopyFrom, True) Then
        Else
            Exit Function
        End If
Err_Exit:
        Return False
    End Function


    ''' <summary>
    ''' Drops the references and empties the analysis collection and messages.
    ''' </summary>
    Private Sub DisposeObjects()

        _man = Nothing
        _parent = Nothing

        If _mdePosRefChargenAnalysen IsNot Nothing Then
            _mdePosRefChargenAnalysen.Clear()
            _mdePosRefChargenAnalysen = Nothing
        End If

        If _errors IsNot Nothing Then
            _errors.Clear()
            _errors = Nothing
        End If

    End Sub


#Region " Implementation of IDisposable Interface "
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The cleanup runs only for an explicit Dispose call; the class declares no finalizer.
            DisposeObjects()
        End If
    End Sub
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster korrekt zu implementieren.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(ByVal disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        ' Tells the runtime that no finalizer needs to run for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
