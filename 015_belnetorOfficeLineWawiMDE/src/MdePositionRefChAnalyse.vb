' Holds one analysis measurement attached to a batch line of a referenced MDE document position:
' the characteristic ID, target value, absolute tolerance bounds, actual value, remarks, editor
' and date. The row is keyed by machine, session, document, position, batch, reference position,
' reference sub-position and analysis ID. Initialize must supply the Mandant first, because the
' MerkmalID setter, Save and Delete all reach the database through it. Property setters mark the
' object dirty only when a value actually changes, and Save writes through
' SqlMdeBelegPositionReferenzChAnalyse and then clears that flag. Errors and warnings collect in
' an MDEApplicationStateInfo that is chained to the parent batch's collection.
Imports belnetor.OfficeLine.Mde
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class MdePositionRefChAnalyse
    Implements IDisposable

#Region " Variablen "

    Private Const _modulname As String = "MdePositionRefChAnalyse"
    ''' <summary>
    ''' Set only by Initialize; the MerkmalID setter, Save and Delete dereference it, so those need
    ''' Initialize to have run.
    ''' </summary>
    Private _man As Mandant
    Private _parent As MdePositionRefCh
    Private _machineID As String = String.Empty
    ''' <summary>
    ''' Key fields; together with the Mandant they select the row that Delete removes and that Equal
    ''' compares.
    ''' </summary>
    Private _sessionId As Integer
    Private _mdeBelID As Long
    ''' <summary>
    ''' Revision number, filled only in archive save mode (by Save or ReadKeys); its setter is
    ''' Friend, so code outside the assembly can only read it.
    ''' </summary>
    Private _aenderungsNummer As Integer
    Private _mdeBelPosId As Integer
    Private _mdeBelPosChId As Integer
    Private _referenzBelPosId As Integer
    Private _referenzBelPosStId As Integer
    Private _analyseId As Integer

    Private _merkmalID As Integer
    ''' <summary>
    ''' Cached label and group from abaAnalysenMerkmale, refreshed only when MerkmalID changes
    ''' through its setter; neither has a setter of its own.
    ''' </summary>
    Private _merkmalBezeichnung As String
    Private _merkmalGruppe As Integer
    Private _sollwert As Nullable(Of Decimal)
    Private _toleranzAbsolutMin As Nullable(Of Decimal)
    Private _toleranzAbsolutMax As Nullable(Of Decimal)
    Private _istwert As Nullable(Of Decimal)
    Private _bemerkungen As String
    Private _bearbeiter As String
    Private _datum As Date
    Private _rowGuid As String = String.Empty
    ''' <summary>
    ''' Created lazily by the Errors property; Nothing until first access and again after disposal.
    ''' </summary>
    Private _errors As MDEApplicationStateInfo
    ''' <summary>
    ''' Change flag: raised by setters on a real change, cleared by Save and Clear, raised by
    ''' ClearFehler.
    ''' </summary>
    Private _dirty As Boolean
    Private _garritixProperties As ParameterBag

#End Region

#Region " Properties "

    Public Property Parent() As MdePositionRefCh
        Get
            Return _parent
        End Get
        Set(ByVal Value As MdePositionRefCh)
            _parent = Value
            ' Unlike the other setters, this marks the object dirty even when the same parent is
            ' assigned again.
            _dirty = True
        End Set
    End Property

    Public Property MachineID() As String
        Get
            Return _machineID
        End Get
        Set(ByVal Value As String)
            ' Setters compare before assigning, so writing back the current value leaves Dirty
            ' unchanged.
            If Not String.Equals(Value, _machineID) Then
                _machineID = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property sessionId() As Integer
        Get
            Return _sessionId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _sessionId) Then
                _sessionId = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property MdeBelID() As Long
        Get
            Return _mdeBelID
        End Get
        Set(ByVal value As Long)
            If Not Object.Equals(value, _mdeBelID) Then
                _mdeBelID = value
                _dirty = True
            End If
        End Set
    End Property

    Public Property MdeBelPosId() As Integer
        Get
            Return _mdeBelPosId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _mdeBelPosId) Then
                _mdeBelPosId = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property MdeBelPosChID() As Integer
        Get
            Return _mdeBelPosChId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _mdeBelPosChId) Then
                _mdeBelPosChId = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property ReferenzBelPosId() As Integer
        Get
            Return _referenzBelPosId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _referenzBelPosId) Then
                _referenzBelPosId = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property ReferenzBelPosStId() As Integer
        Get
            Return _referenzBelPosStId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _referenzBelPosStId) Then
                _referenzBelPosStId = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal value As Boolean)
            ' Assigns unconditionally, letting callers force or reset the change flag.
            _dirty = value
        End Set
    End Property

    Public Property AenderungsNummer() As Integer
        Get
            Return _aenderungsNummer
        End Get
        Friend Set(ByVal value As Integer)
            ' Friend, so only code in this assembly, such as Save in archive mode, can change the
            ' revision number.
            If Not Object.Equals(value, _aenderungsNummer) Then
                _dirty = True
                _aenderungsNummer = value
            End If
        End Set
    End Property

    Public Property RowGuid() As String
        Get
            Return _rowGuid
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Value, _rowGuid) Then
                _rowGuid = Value
                _dirty = True
            End If
        End Set
    End Property

#Region "Garritix"

    Public ReadOnly Property GarritixProperties() As ParameterBag
        Get
            ' The bag is created on first access, so the property never returns Nothing.
            If _garritixProperties Is Nothing Then
                _garritixProperties = New ParameterBag()
            End If
            Return _garritixProperties
        End Get
    End Property

#End Region

    Public ReadOnly Property Errors() As MDEApplicationStateInfo
        Get
            Dim lvParent As MDEApplicationStateInfo = Nothing

            ' The collection is built once, and the parent link and the "MerkmalID n" label are
            ' captured at that moment. Setting Parent or MerkmalID later does not change them:
            ' reading Errors while MerkmalID is 7 keeps the label "MerkmalID 7" until disposal.
            If _errors Is Nothing Then
                If Me.Parent IsNot Nothing Then
                    lvParent = Me.Parent.Errors
                End If
                _errors = New MDEApplicationStateInfo(lvParent, $"MerkmalID {MerkmalID}")
            End If
            Return _errors
        End Get
    End Property

    '------------------------------------------------------------------------------ 
    '--- MDE - Daten --- 
    '------------------------------------------------------------------------------ 
    Public Property AnalyseID() As Integer
        Get
            Return _analyseId
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _analyseId) Then
                _analyseId = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property Bemerkungen() As String
        Get
            Return _bemerkungen
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Value, _bemerkungen) Then
                _bemerkungen = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property Bearbeiter() As String
        Get
            Return _bearbeiter
        End Get
        Set(ByVal Value As String)
            If Not String.Equals(Value, _bearbeiter) Then
                _bearbeiter = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property MerkmalID() As Integer
        Get
            Return _merkmalID
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(Value, _merkmalID) Then
                _merkmalID = Value
                _dirty = True

                ' On a changed ID the label and group are read from abaAnalysenMerkmale for the
                ' current Mandant with an uncommitted read, which needs _man. Assigning the same
                ' ID again skips the lookup.
                Const tableExpression As String = "abaAnalysenMerkmale WITH (ReadUnCommitted)"
                Dim whereClause As String = $"Mandant = {_man.Id} AND MerkmalID = {_merkmalID}"
                With _man.MainDevice.GenericConnection.Lookup
                    _merkmalBezeichnung = .GetString("Bezeichnung", tableExpression, whereClause)
                    _merkmalGruppe = .GetInt32("MerkmalGruppe", tableExpression, whereClause)
                End With
            End If
        End Set
    End Property

    Public ReadOnly Property MerkmalBezeichnung() As String
        Get
            Return _merkmalBezeichnung
        End Get
    End Property

    Public ReadOnly Property MerkmalGruppe() As Integer
        Get
            Return _merkmalGruppe
        End Get
    End Property

    Public Property Istwert() As Nullable(Of Decimal)
        Get
            Return _istwert
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            ' Object.Equals boxes both nullables, so Nothing equals Nothing while 1.5 differs from
            ' Nothing; clearing a value therefore still marks the object dirty.
            If Not Object.Equals(Value, _istwert) Then
                _istwert = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property Sollwert() As Nullable(Of Decimal)
        Get
            Return _sollwert
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If Not Object.Equals(Value, _sollwert) Then
                _sollwert = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property ToleranzAbsolutMin() As Nullable(Of Decimal)
        Get
            Return _toleranzAbsolutMin
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If Not Object.Equals(Value, _toleranzAbsolutMin) Then
                _toleranzAbsolutMin = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property ToleranzAbsolutMax() As Nullable(Of Decimal)
        Get
            Return _toleranzAbsolutMax
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            If Not Object.Equals(Value, _toleranzAbsolutMax) Then
                _toleranzAbsolutMax = Value
                _dirty = True
            End If
        End Set
    End Property

    Public Property Datum() As Date
        Get
            Return _datum
        End Get
        Set(ByVal Value As Date)
            If Not Object.Equals(Value, _datum) Then
                _datum = Value
                _dirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property istFehler() As Boolean
        Get
            ' Reading this creates the Errors collection if needed; it is true once at least one
            ' error is recorded.
            Return Errors.NumberOfErrors > 0
        End Get
    End Property

    Public ReadOnly Property istWarnung() As Boolean
        Get
            Return Errors.NumberOfWarnings > 0
        End Get
    End Property

    Public ReadOnly Property Warnungen(Optional ByVal del As String = vbCrLf) As String
        Get
            Dim message As New System.Text.StringBuilder()
            ' Descriptions are separated by the given delimiter.
            For Each err As ApplicationStateInfoItem In Errors.Warnings
                ' The delimiter goes only between entries: warnings "A" and "B" with del "; " give
                ' "A; B", and no warnings give an empty string.
                If message.Length > 0 Then message.Append(del)
                message.Append(err.Description)
            Next
            Return message.ToString()
        End Get
    End Property

#End Region

#Region " Methods "


    Public Function Initialize(ByVal man As Mandant) As Boolean
        Try
            ' Only stores the Mandant; the Catch rethrows unchanged, so the result is either True
            ' or an exception.
            _man = man
            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    Public ReadOnly Property Fehler(Optional ByVal del As String = vbCrLf) As String
        Get
            Dim message As New System.Text.StringBuilder()
            ' Descriptions are separated by the given delimiter.
            For Each err As ApplicationStateInfoItem In Errors.Errors
                ' Same joining as Warnungen, but over the error entries.
                If message.Length > 0 Then message.Append(del)
                message.Append(err.Description)
            Next
            Return message.ToString()
        End Get
    End Property

    ' Save
    Public Function Save(ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, _
                         ByVal aenderungsNummer As Integer) As Boolean
        ' Check required properties
        If Me.AnalyseID <= 0 Then Me.AnalyseID = BasicFunctions.GetBelnetorTan(_man, "abaMdeBelegePositionenReferenzChAnalysen", 1)
        ' Just above, a zero or negative AnalyseID is replaced by a number drawn for this table,
        ' and in archive mode the caller's revision number is stored here. Both happen before the
        ' command is built, because it reads its values from this object.
        If lSaveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then Me.AenderungsNummer = aenderungsNummer

        'Save Merkmal Analysen
        With SqlMdeBelegPositionReferenzChAnalyse.SaveCommand(_man, Me, lSaveMode)
            ' The command is built from the current values with the given save mode and run once;
            ' if it throws, Dirty stays set because the flag is cleared only afterward.
            .ExecuteNonQuery()
        End With

        ' Reaching here means the write did not throw; there is no path that returns False.
        _dirty = False
        Return True
    End Function

    Public Function Load(ByVal machId As String, ByVal sessionId As Integer, ByVal belegID As Integer, _
                        ByVal belPosID As Integer, ByVal mdeBelPosChID As Integer, ByVal referenzBelPosId As Integer, ByVal referenzBelPosStId As Integer, ByVal analyseID As Integer, _
                        ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, _
                        ByVal aenderungsNummer As Integer) As Boolean

        ' Every call throws NotSupportedException; none of the parameters are used.
        Throw New NotSupportedException("Load ist veraltet. MdeBelegPositionReferenzChAnalyseDataProvider.LoadMdeBelPosRefChargenAnalysen() verwenden.")

    End Function

    Friend Function ReadKeys(ByVal reader As IGenericReader,
                             ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Boolean
        ' Fields are assigned directly rather than through the setters, so Dirty keeps its value
        ' and no Merkmal lookup runs.
        _machineID = reader.GetString("MachineID")
        _sessionId = reader.GetInt32("SessionID")
        _mdeBelID = reader.GetInt64("MdeBelID")
        _mdeBelPosId = reader.GetInt32("MdeBelPosID")
        _mdeBelPosChId = reader.GetInt32("MdeBelPosChID")
        _referenzBelPosId = reader.GetInt32("ReferenzBelPosID")
        _referenzBelPosStId = reader.GetInt32("ReferenzBelPosStID")
        _analyseId = reader.GetInt32("AnalyseID")

        ' The AenderungsNr column is read only in archive mode; in other modes the revision field
        ' keeps its previous value.
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            _aenderungsNummer = reader.GetInt32("AenderungsNr")
        End If
    End Function


    ' Clear
    Public Sub Clear()

        Try
            _machineID = String.Empty
            _sessionId = 0
            _mdeBelID = 0
            _mdeBelPosId = 0
            _mdeBelPosChId = 0
            _referenzBelPosId = 0
            _referenzBelPosStId = 0
            _analyseId = 0
            ' Only MerkmalID goes through its setter. When it was nonzero, the lookup runs with ID
            ' 0, which needs _man, and refreshes the cached label and group. When it was already
            ' 0, the cached label stays.
            Me.MerkmalID = 0
            _bearbeiter = String.Empty
            _bemerkungen = String.Empty
            _datum = Date.FromOADate(0)
            _istwert = Nothing
            _sollwert = Nothing
            _toleranzAbsolutMin = Nothing
            _toleranzAbsolutMax = Nothing
            _rowGuid = String.Empty
            ' Clearing messages here creates the collection first if it did not yet exist.
            Errors.Clear()
            ' Dirty is cleared last because the MerkmalID setter above may have raised it.
            _dirty = False
        Catch ex As Exception
            ' A failure, such as a missing Mandant during the lookup, is logged into Errors and
            ' leaves the later fields unreset.
            Integration.Tools.LogError(ex, Errors)
            Return
        End Try
    End Sub

    Public Sub ClearFehler()
        Errors.Clear()
        ' Unlike Clear, dropping the messages counts as a change.
        _dirty = True
    End Sub

    ' Delete
    Public Function Delete() As Boolean
        Dim sql As String
        ' The row is matched by Mandant and all eight key fields; numbers are inserted with CStr,
        ' and MachineID passes through ToSqlString for quoting.
        sql = "DELETE FROM abaMdeBelegePositionenReferenzChAnalysen " & _
              " WHERE (Mandant = " & CStr(_man.Id) & ")" & _
              " AND (MachineID = " & Renlarex.Core.Tools.SqlStrings.ToSqlString(_machineID) & ")" & _
              " AND (SessionId = " & CStr(_sessionId) & ")" & _
              " AND (MdeBelID = " & CStr(_mdeBelID) & ")" & _
              " AND (MdeBelPosId = " & CStr(_mdeBelPosId) & ")" & _
              " AND (MdeBelPosCHID = " & CStr(_mdeBelPosChId) & ")" & _
              " AND (ReferenzBelPosId = " & CStr(_referenzBelPosId) & ")" & _
              " AND (ReferenzBelPosStId = " & CStr(_referenzBelPosStId) & ")" & _
              " AND (AnalyseID = " & CStr(_analyseId) & ")"
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sql)
        ' Returns True whenever ExecuteNonQuery does not throw, even if no row matched.
        Return True
    End Function

    ' Kopieren
    Public Sub CopyValues(ByVal sourceChAnalyse As MdePositionRefChAnalyse, ByVal onlyInfos As Boolean)
        Try
            If sourceChAnalyse Is Nothing Then Return

            With sourceChAnalyse
                ' With onlyInfos, the identifying keys (RowGuid, machine, session, document,
                ' position, batch) are kept, and only reference keys, analysis ID, revision and
                ' measurement data are taken over.
                If Not onlyInfos Then
                    ' An empty source RowGuid never overwrites the target's value.
                    If Not Info.IsNullOrEmpty(.RowGuid) Then Me.RowGuid = .RowGuid
                    MachineID = .MachineID
                    sessionId = .sessionId
                    MdeBelID = .MdeBelID
                    MdeBelPosId = .MdeBelPosId
                    MdeBelPosChID = .MdeBelPosChID
                End If
                ReferenzBelPosId = .ReferenzBelPosId
                ReferenzBelPosStId = .ReferenzBelPosStId
                ' These two are assigned to fields, so they never mark the object dirty; the other
                ' assignments use setters and flag a change only when values differ.
                _analyseId = .AnalyseID
                _aenderungsNummer = .AenderungsNummer

                Istwert = .Istwert
                Sollwert = .Sollwert
                ToleranzAbsolutMin = .ToleranzAbsolutMin
                ToleranzAbsolutMax = .ToleranzAbsolutMax
                ' Runs the Merkmal lookup when the ID differs, so this target needs its own
                ' Mandant set.
                MerkmalID = .MerkmalID
                Bearbeiter = .Bearbeiter
                Bemerkungen = .Bemerkungen
                Datum = .Datum

                ' Source messages are copied into this object's collection, creating it if needed.
                .Errors.CopyTo(Errors)
            End With

        Catch ex As Exception
            ' An exception stops the copy partway and is logged; assignments already made remain.
            Integration.Tools.LogError(ex, Errors)
            Return
        End Try
    End Sub

    Public Function Equal(ByVal posRefChAnalyse As MdePositionRefChAnalyse) As Boolean

        Try
            If posRefChAnalyse Is Nothing Then
                Return False
            Else
                If Object.ReferenceEquals(Me, posRefChAnalyse) Then
                    Return True
                Else
                    Dim isEqual As Boolean

                    With posRefChAnalyse
                        isEqual = True
                        ' Non-short-circuit And evaluates every comparison even after a mismatch.
                        ' RowGuid, AenderungsNummer, the cached Merkmal label and the messages
                        ' take no part in the result.
                        isEqual = isEqual And String.Equals(MachineID, .MachineID)
                        isEqual = isEqual And Object.Equals(sessionId, .sessionId)
                        isEqual = isEqual And Object.Equals(MdeBelID, .MdeBelID)
                        isEqual = isEqual And Object.Equals(MdeBelPosId, .MdeBelPosId)
                        isEqual = isEqual And Object.Equals(ReferenzBelPosId, .ReferenzBelPosId)
                        isEqual = isEqual And Object.Equals(ReferenzBelPosStId, .ReferenzBelPosStId)
                        isEqual = isEqual And Object.Equals(MdeBelPosChID, .MdeBelPosChID)
                        isEqual = isEqual And Object.Equals(AnalyseID, .AnalyseID)
                        isEqual = isEqual And Object.Equals(MerkmalID, .MerkmalID)
                        isEqual = isEqual And String.Equals(Bearbeiter, .Bearbeiter)
                        isEqual = isEqual And String.Equals(Bemerkungen, .Bemerkungen)
                        isEqual = isEqual And Date.Equals(Datum, .Datum)

                        ' Nullable values are compared only when both sides hold one: Istwert 5
                        ' against Nothing leaves isEqual unchanged, so a missing value on either
                        ' side counts as a match.
                        If Me.Istwert.HasValue And .Istwert.HasValue Then _
                           isEqual = isEqual And Object.Equals(Me.Istwert, .Istwert)
                        If Me.Sollwert.HasValue And .Sollwert.HasValue Then _
                           isEqual = isEqual And Object.Equals(Me.Sollwert, .Sollwert)
                        If Me.ToleranzAbsolutMin.HasValue And .ToleranzAbsolutMin.HasValue Then _
                           isEqual = isEqual And Object.Equals(Me.ToleranzAbsolutMin, .ToleranzAbsolutMin)
                        If Me.ToleranzAbsolutMax.HasValue And .ToleranzAbsolutMax.HasValue Then _
                           isEqual = isEqual And Object.Equals(Me.ToleranzAbsolutMax, .ToleranzAbsolutMax)
                    End With

                    Equal = isEqual
                End If
            End If
        Catch ex As Exception
            ' After a logged exception the function returns its default, False.
            Integration.Tools.LogError(ex, Errors)
        End Try
    End Function

    ' SetParent
    Public Sub SetParent(ByVal parent As MdePositionRefCh)
        ' Goes through the Parent setter, so the object is always marked dirty.
        Me.Parent = parent
    End Sub

    Private Function ChekFieldSize(ByVal tableName As String) As Boolean
        ChekFieldSize = True
        Dim overflowfield As String = String.Empty
        ' Any runtime error in the checks jumps to L1 and yields False, and an overflow in
        ' Bemerkungen or Bearbeiter jumps there too.
        On Error GoTo L1
        If MdeBasicFunctions.OverFieldSize(_man, tableName, "MdeFehler", Me.Fehler(), overflowfield, True) Then Exit Function
        If MdeBasicFunctions.OverFieldSize(_man, tableName, "Bemerkungen", _bemerkungen, overflowfield, True) Then GoTo L1
        If MdeBasicFunctions.OverFieldSize(_man, tableName, "Bearbeiter", _bearbeiter, overflowfield, True) Then GoTo L1
        Exit Function
L1:
        Return False
    End Function

    ' Dispose
    Private Sub DisposeObjects()
        ' Drops the Mandant and parent references and empties the messages; a later Errors access
        ' builds a fresh collection with no parent link.
        _man = Nothing
        _parent = Nothing
        If _errors IsNot Nothing Then
            _errors.Clear()
            _errors = Nothing
        End If
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the disposing path releases anything; with disposing False nothing happens.
        If disposing Then DisposeObjects()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
