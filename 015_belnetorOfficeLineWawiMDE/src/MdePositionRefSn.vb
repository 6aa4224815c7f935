''' <summary>
''' Holds one serial-number row of a position reference, identified by seven key fields from
''' MachineID to ReferenzBelPosStId. Initialize must run first, because Save, Delete and
''' ChekFieldSize use the stored Mandant. Property setters raise Dirty when a value changes,
''' ReadKeys and Clear write fields directly, and Save clears Dirty once the row is written. Errors
''' is created on first use, chained to the parent reference's Errors, and feeds istFehler,
''' istWarnung, Fehler and Warnungen. CopyValues and Equal work over the same key fields plus
''' Seriennummer.
''' </summary>
<System.Reflection.DefaultMember("Warnungen")>
Public Class MdePositionRefSn
   Implements IDisposable
   Private CONST _modulname As String = "MdePositionRefSn"

   Private _man As Renlarex.OfficeLine.Engine.Mandant
   Private _parent As MdePositionReferenz
   Private _machineID As String = String.Empty
   Private _sessionId As Int32
   Private _mdeBelID As Int64
   Private _aenderungsNummer As Int32
   Private _mdeBelPosId As Int32
   Private _mdeBelPosSnId As Int32
   Private _referenzBelPosId As Int32
   Private _referenzBelPosStId As Int32
   Private _seriennummer As String = String.Empty
   Private _rowGuid As String = String.Empty
   Private _errors As MDEApplicationStateInfo
   ''' <summary>
   ''' Raised by setters and ClearFehler, cleared by Save and Clear, and settable from outside
   ''' through Dirty.
   ''' </summary>
   Private _dirty As Boolean
   Private _garritixProperties As Renlarex.OfficeLine.Shared.ParameterBag

   Public Property Parent As MdePositionReferenz
      Get
         Return _parent
      End Get
      Set(value As MdePositionReferenz)
         _parent = value
         ' Marks dirty unconditionally, even when the same parent is set again; SetParent also
         ' goes through here.
         _dirty = True
      End Set
   End Property

    Public Property MachineID As String
        Get
            Return _machineID
        End Get
        Set(value As String)
            ' Shared String.Equals treats Nothing and an empty string as different, so setting
            ' Nothing over the empty default marks the object dirty.
            If Not String.Equals(value, _machineID) Then
                _dirty = True
                _machineID = value
            End If
        End Set
    End Property

    Public Property sessionId As Int32
        Get
            Return _sessionId
        End Get
        Set(value As Int32)
            ' Or keeps an earlier dirty flag, so this setter only ever turns it on: 5 to 5 leaves
            ' it as it was, 5 to 6 sets it.
            _dirty = _dirty Or (value <> _sessionId)
            _sessionId = value
        End Set
    End Property

    Public Property MdeBelID As Int64
        Get
            Return _mdeBelID
        End Get
        Set(value As Int64)
            _dirty = _dirty Or (value <> _mdeBelID)
            _mdeBelID = value
        End Set
    End Property

   Public Property MdeBelPosId As Int32
      Get
         Return _mdeBelPosId
      End Get
        Set(value As Int32)
            _dirty = _dirty Or (value <> _mdeBelPosId)
            _mdeBelPosId = value
        End Set
    End Property

   ''' <summary>
   ''' PrimaryKey aus abaMdeBelegePositionenReferenzSn
   ''' </summary>
   ''' <value></value>
   ''' <returns></returns>
   ''' <remarks></remarks>
    Public Property mdeBelPosSnId As Int32
        Get
            Return _mdeBelPosSnId
        End Get
        Set(value As Int32)
            _dirty = _dirty Or (value <> _mdeBelPosSnId)
            _mdeBelPosSnId = value
        End Set
    End Property

   Public Property ReferenzBelPosId As Int32
      Get
         Return _referenzBelPosId
      End Get
      Set(value As Int32)
         _referenzBelPosId = value
         ' Unlike the neighbouring setters, any assignment marks dirty, even of the current value.
         _dirty = True
      End Set
   End Property

   Public Property ReferenzBelPosStId As Int32
      Get
         Return _referenzBelPosStId
      End Get
        Set(value As Int32)
            ' Object.Equals compares the boxed integer values, so assigning the current number
            ' leaves Dirty as it is.
            If Not Object.Equals(value, _referenzBelPosStId) Then
                _referenzBelPosStId = value
                _dirty = True
            End If
        End Set
   End Property

   Public Property Dirty As Boolean
      Get
         Return _dirty
      End Get
        Set(value As Boolean)
            _dirty = value
        End Set
    End Property

   Public Property AenderungsNummer As Int32
      Get
         Return _aenderungsNummer
      End Get
        Friend Set(value As Int32)
            If Not Object.Equals(value, _aenderungsNummer) Then
                _dirty = True
                _aenderungsNummer = value
            End If
        End Set
   End Property

   Public Property Seriennummer As String
      Get
         Return _seriennummer
      End Get
      Set(value As String)
            ' VB string comparison treats Nothing as an empty string, so unlike MachineID,
            ' replacing an empty serial number with Nothing does not mark dirty.
            _dirty = _dirty Or (value <> _seriennummer)
            _seriennummer = value
      End Set
   End Property

   Public Property RowGuid As String
      Get
         Return _rowGuid
      End Get
        Set(value As String)
            _dirty = _dirty Or (value <> _rowGuid)
            _rowGuid = value
        End Set
    End Property

   Public ReadOnly Property GarritixProperties As Renlarex.OfficeLine.Shared.ParameterBag
      Get
         ' Created on first read and kept for the object's lifetime; neither Clear nor
         ' DisposeObjects resets it.
         If _garritixProperties Is Nothing Then _garritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag
         Return _garritixProperties
      End Get
   End Property

   Public ReadOnly Property Errors As MDEApplicationStateInfo
      Get
            Dim pStateInfo As MDEApplicationStateInfo = Nothing
         If _errors Is Nothing Then
             ' The parent's Errors is taken once, at first access, together with the current
             ' Seriennummer; setting Parent or Seriennummer later does not rebuild this object.
             If Not Parent Is Nothing Then pStateInfo = Parent.Errors
             _errors = New MDEApplicationStateInfo(pStateInfo, Seriennummer)
         End If
         Return _errors
      End Get
   End Property

   Public Function ToSeriennummernEintrag() As LagerEngine.SeriennummernEintrag
      ' Only the serial number is carried over; the reference keys stay behind.
      Dim sne As New LagerEngine.SeriennummernEintrag
      sne.Seriennummer = Seriennummer
      Return sne
   End Function


   Public ReadOnly Property istFehler As Boolean
      Get
         Return Errors.NumberOfErrors > 0
      End Get
   End Property

   Public ReadOnly Property istWarnung As Boolean
      Get
         Return Errors.NumberOfWarnings > 0
      End Get
   End Property

    Public ReadOnly Property Warnungen(Optional ByVal del As String = vbCrLf) As String
        Get
            Dim istrErr As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem
            Dim lErrStr As New System.Text.StringBuilder
            ' Descriptions are separated by del. With no warnings the result is an empty
            ' string.
            For Each istrErr In Errors.Warnings
                If lErrStr.Length > 0 Then lErrStr.Append(del)
                lErrStr.Append(istrErr.Description)
            Next
            Return lErrStr.ToString
        End Get
    End Property

   Public ReadOnly Property Fehler(Optional ByVal del As String = vbCrLf) As String
      Get
         Dim istrErr As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem
         Dim lErrStr As new System.Text.StringBuilder
         ' Same joining as Warnungen, over Errors.Errors: two errors A and B with the default
         ' separator give A, a CR LF pair, then B, with nothing before the first.
         For Each istrErr In Errors.Errors
            If lErrStr.Length > 0 Then lErrStr.Append(del)
            lErrStr.Append(istrErr.Description)
         Next
         Return lErrStr.ToString
      End Get
   End Property

    Public Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant) As Boolean
        Try
            _man = man
            Return True
        Catch ex As System.Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Speichert die Position in Abhänigkeit von SaveMode.
    ''' </summary>
    ''' <param name="lSaveMode">SaveMode.</param>
    ''' <returns>True.</returns>
    ''' <remarks></remarks>
    Public Function Save(ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As Boolean
        ' A key of zero or below counts as unassigned; a new one is drawn for table
        ' abaMdeBelegePositionenReferenzSn and set through the property, which marks dirty.
        If _mdeBelPosSnId <= 0 Then mdeBelPosSnId = Integration.BasicFunctions.GetBelnetorTan(_man, "abaMdeBelegePositionenReferenzSn", 1)

        ' In archive mode the given change number is stored before the command is built from Me;
        ' other modes keep the current value.
        If (lSaveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then Me.AenderungsNummer = aenderungsNummer

        ' If the command throws, the exception propagates and Dirty stays set, so the object still
        ' counts as unsaved.
        SqlMdeBelegPositionReferenzSn.SaveCommand(_man, Me, lSaveMode).ExecuteNonQuery()
        _dirty = False
        Return True
    End Function

   ''' <summary>
   ''' AenderungsNummer, Parent and GarritixProperties are not reset here. Exceptions are logged into
   ''' Errors, not rethrown.
   ''' </summary>
   Public Sub Clear()
      Try
         _machineID = String.Empty
         _sessionId = 0
         _mdeBelID = 0
         _mdeBelPosId = 0
         _mdeBelPosSnId = 0
         _referenzBelPosId = 0
         _referenzBelPosStId = 0
         _seriennummer = String.Empty
         _rowGuid = String.Empty

         ' Going through the Errors property creates the error list if it does not exist yet.
         Errors.Clear()
         _dirty = False
      Catch ex As Exception
         Integration.Tools.LogError(ex, Errors)
      End Try
   End Sub

   Public Sub ClearFehler()
      Errors.Clear()
      ' Unlike Clear, which leaves Dirty false, emptying only the errors marks the object dirty.
      _dirty = True
   End Sub

    ''' <summary>
    ''' Löscht die Position.
    ''' </summary>
    ''' <returns>True bei Erfolg.</returns>
    ''' <remarks></remarks>
    Public Function Delete() As Boolean
        Dim lSql As String

        lSql = "DELETE FROM abaMdeBelegePositionenReferenzSn" + String.Empty
        ' Requires Initialize, since _man supplies both the Mandant id and the connection.
        lSql &= " WHERE (Mandant = " & CStr(_man.Id) & ")"
        ' The string key is quoted via ToSqlString; the numeric keys below are appended as plain
        ' numbers.
        lSql &= " AND (MachineID = " & Renlarex.Core.Tools.SqlStrings.ToSqlString(_machineID) & ")"
        lSql &= " AND (SessionId = " & _sessionId & ")"
        lSql &= " AND (MdeBelID = " & _mdeBelID & ")"
        lSql &= " AND (MdeBelPosId = " & _mdeBelPosId & ")"
        lSql &= " AND (mdeBelPosSnId = " & _mdeBelPosSnId & ")"
        lSql &= " AND (ReferenzBelPosId = " & _referenzBelPosId & ")"
        lSql &= " AND (ReferenzBelPosStId = " & _referenzBelPosStId & ")"
        ' All seven key fields and the Mandant must match, so a cleared object, with every key
        ' zero or empty, matches only rows stored with those values; exceptions from the
        ' connection propagate, and True is returned otherwise.
        _man.MainDevice.GenericConnection.ExecuteNonQuery(lSql)
        Return True
    End Function

    Public Function Load(ByVal machId As String, ByVal sessionId As Integer, ByVal belegID As Int64, ByVal belPosID As Integer, ByVal mdeBelPosSnId As Integer, ByVal referenzBelPosId As Integer, ByVal referenzBelPosStId As Integer, ByVal lSaveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Int32) As Boolean
        Throw New NotSupportedException("Load ist veraltet. MdeBelegPositionReferenzSnDataProvider.LoadMdeBelPosRefSeriennummern() verwenden.")
    End Function

    ''' <summary>
    ''' PrimaryKey aus Reader einlesen.
    ''' </summary>
    ''' <param name="reader">Reader.</param>
    ''' <param name="saveMode">SaveMode</param>
    ''' <remarks></remarks>
    Friend Function ReadKeys(ByVal reader As Renlarex.OfficeLine.Data.IGenericReader, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Boolean
        ' Fields are written directly, bypassing the setters, so reading keys leaves Dirty
        ' unchanged; Seriennummer and RowGuid are not read here.
        _machineID = reader.GetString("MachineID")
        _sessionId = reader.GetInt32("SessionID")
        _mdeBelID = reader.GetInt64("MdeBelID")
        _mdeBelPosId = reader.GetInt32("MdeBelPosID")
        _mdeBelPosSnId = reader.GetInt32("MdeBelPosSnId")
        _referenzBelPosId = reader.GetInt32("ReferenzBelPosID")
        _referenzBelPosStId = reader.GetInt32("ReferenzBelPosStID")

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            ' The change number column is read only in archive mode; other modes keep the current
            ' value.
            _aenderungsNummer = reader.GetInt32("AenderungsNr")
        End If
    End Function

    Public Sub CopyValues(sourcePosRefSn As MdePositionRefSn, onlyInfos As Boolean)
        Try
            If sourcePosRefSn Is Nothing Then
                Return
            End If

            With sourcePosRefSn
                ' With onlyInfos True the key fields and RowGuid are kept, and only the
                ' references, serial number, errors and change number are copied.
                If Not onlyInfos Then
                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(.RowGuid) Then RowGuid = .RowGuid

                    ' Assigned through the setters, so each changed value marks this object dirty.
                    MachineID = .MachineID
                    sessionId = .sessionId
                    MdeBelID = .MdeBelID
                    MdeBelPosId = .MdeBelPosId
                    mdeBelPosSnId = .mdeBelPosSnId
                End If

                ReferenzBelPosId = .ReferenzBelPosId
                ReferenzBelPosStId = .ReferenzBelPosStId
                Seriennummer = .Seriennummer

                ' The source's errors are copied into this object's Errors, creating either list
                ' on first access.
                .Errors.CopyTo(Errors)
                ' Written to the field directly, so the change number itself does not raise Dirty.
                _aenderungsNummer = .AenderungsNummer
            End With
            Return
        Catch ex As Exception
            Integration.Tools.LogError(ex, Errors)
        End Try
    End Sub

    Public Function Equal(mdePosRefSn As MdePositionRefSn) As Boolean
        Try
            Dim bRet As Boolean

            If mdePosRefSn Is Nothing Then
            ElseIf Me Is mdePosRefSn Then
                Return True
            Else
                With mdePosRefSn
                    ' Compares the seven keys and Seriennummer only; RowGuid, AenderungsNummer and
                    ' errors are ignored, and VB string equality treats Nothing and empty as
                    ' equal.
                    bRet = (Me.MachineID = .MachineID)
                    bRet = bRet And (Me.sessionId = .sessionId)
                    bRet = bRet And (Me.MdeBelID = .MdeBelID)
                    bRet = bRet And (Me.MdeBelPosId = .MdeBelPosId)
                    bRet = bRet And (Me.mdeBelPosSnId = .mdeBelPosSnId)
                    bRet = bRet And (Me.ReferenzBelPosId = .ReferenzBelPosId)
                    bRet = bRet And (Me.ReferenzBelPosStId = .ReferenzBelPosStId)
                    bRet = bRet And (Me.Seriennummer = .Seriennummer)
                End With
                Return bRet
            End If
        Catch ex As Exception
            ' An exception is logged into this object's Errors and the method then returns False.
            Integration.Tools.LogError(ex, Errors)
        End Try
        Return False
    End Function

   Public Sub SetParent(ByVal parent As MdePositionReferenz)
      Me.Parent = parent
   End Sub

   Private Function ChekFieldSize(ByVal tableName As String) As Boolean
      Dim bRet As Boolean
      Dim newVal As String = String.Empty

      bRet = True
      On Error GoTo ErrorHandler

      ' Returns True only when OverFieldSize reports False for the joined error text in column
      ' MdeFehler; if it reports True, the empty branch falls through to ErrorHandler and returns
      ' False, as does any runtime error.
      If OverFieldSize(_man, tableName, "MdeFehler", Renlarex.Core.Tools.ConversionHelper.ToString(Fehler), newVal, True) Then
      Else
         Return bRet
      End If
ErrorHandler:
      Return False
   End Function

   Private Sub DisposeObjects()
      ' References are only released, not disposed. GarritixProperties is kept.
      _man = Nothing
      _parent = Nothing
      If Not _errors Is Nothing Then
         ' Errors is emptied and dropped; a later read creates a fresh one, and with _parent
         ' cleared it has no parent chain.
         _errors.Clear()
         _errors = Nothing
      End If
   End Sub

   Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
         DisposeObjects()
      End If
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub

End Class
