''' <summary>
''' Models one colli row under a pallet reference of an MDE document position, holds the MDE
''' document position collection that keeps a parallel ColliCollection, and gathers shared helpers
''' for production batches (Chargen). A colli row carries its composite key (machine, session,
''' document, position, pallet, colli, reference position), tracks changes in a Dirty flag through
''' its setters, and keeps its messages in an error bag chained to its parent pallet. Initialize
''' must supply the client before Save or Delete, since both use it for the database. The batch
''' helpers mostly forward to ChargenIntegrationFactory, and choose between variant-aware and plain
''' overloads or WHERE clauses by a once-per-client check for the AuspraegungID column.
''' </summary>
Public Class MdePositionRefPalColli
    Implements IDisposable
    ''' <summary>
    ''' Client set by Initialize; Save and Delete read it, so both fail until Initialize has run.
    ''' </summary>
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _parent As MdePositionRefPal
    Private _machineID As String = String.Empty
    Private _sessionID As Integer
    Private _mdeBelID As Long
    Private _aenderungsNummer As Integer
    Private _mdeBelPosId As Integer
    Private _mdeBelPosPalId As Integer
    Private _referenzBelPosId As Integer
    Private _referenzBelPosStId As Integer
    ''' <summary>
    ''' Created on first read of Colli; it also holds the colli ID, so MdeBelPosPalColliID never has
    ''' a field of its own.
    ''' </summary>
    Private _colli As belnetor.OfficeLine.Integration.Colli
    Private _rowGuid As String = String.Empty

    ''' <summary>
    ''' Built lazily by Errors and chained to the parent's bag at that moment; Clear and
    ''' DisposeObjects set it back to Nothing.
    ''' </summary>
    Private _errors As MDEApplicationStateInfo
    ''' <summary>
    ''' Set by every key setter when a value really changes, reset by Save and Clear; ReadKeys
    ''' writes fields directly and so leaves it alone, except for the colli ID.
    ''' </summary>
    Private _dirty As Boolean

    ''' <summary>
    ''' Created empty on first read of GarritixProperties.
    ''' </summary>
    Private _garritixProperties As Renlarex.OfficeLine.Shared.ParameterBag

#Region "Properties"

    Public Property Parent As MdePositionRefPal
        Get
            Return _parent
        End Get
        Set(value As MdePositionRefPal)
            _parent = value
            ' Marks the row dirty even when the same parent is assigned again, unlike the other
            ' setters which compare first.
            _dirty = True
        End Set
    End Property

    Public Property MachineID As String
        Get
            Return (_machineID)
        End Get
        Set(value As String)
            If (Not String.Equals(value, _machineID)) Then
                _dirty = True
                _machineID = value
            End If
        End Set
    End Property

    Public Property SessionID As Integer
        Get
            Return (_sessionID)
        End Get
        Set(value As Integer)
            If (Not value = _sessionID) Then
                _dirty = True
                _sessionID = value
            End If
        End Set
    End Property

    Public Property MdeBelID As Long
        Get
            Return (_mdeBelID)
        End Get
        Set(value As Long)
            If (Not value = _mdeBelID) Then
                _dirty = True
                _mdeBelID = value
            End If
        End Set
    End Property

    Public Property MdeBelPosId As Integer
        Get
            Return (_mdeBelPosId)
        End Get
        Set(value As Integer)
            If (Not value = _mdeBelPosId) Then
                _dirty = True
                _mdeBelPosId = value
            End If
        End Set
    End Property

    Public Property MdeBelPosPalID As Integer
        Get
            Return (_mdeBelPosPalId)
        End Get
        Set(value As Integer)
            If (Not value = _mdeBelPosPalId) Then
                _dirty = True
                _mdeBelPosPalId = value
            End If
        End Set
    End Property

    Public Property MdeBelPosPalColliID As Integer
        Get
            ' Reading the ID creates an empty Colli if none exists yet, so the getter never meets
            ' Nothing.
            Return Me.Colli.ColliId
        End Get
        Set(value As Integer)
            If (Not value = Me.Colli.ColliId) Then
                _dirty = True
                Me.Colli.ColliId = value
            End If
        End Set
    End Property

    Public Property ReferenzBelPosId As Integer
        Get
            Return (_referenzBelPosId)
        End Get
        Set(value As Integer)
            If (Not value = _referenzBelPosId) Then
                _dirty = True
                _referenzBelPosId = value
            End If
        End Set
    End Property

    Public Property ReferenzBelPosStId As Integer
        Get
            Return (_referenzBelPosStId)
        End Get
        Set(value As Integer)
            If (Not value = _referenzBelPosStId) Then
                _dirty = True
                _referenzBelPosStId = value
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

    Public Property AenderungsNummer As Integer
        Get
            Return (_aenderungsNummer)
        End Get
        Friend Set(value As Integer)
            If (Not value = _aenderungsNummer) Then
                _dirty = True
                _aenderungsNummer = value
            End If
        End Set
    End Property

    Public Property Colli As belnetor.OfficeLine.Integration.Colli
        Get
            If _colli Is Nothing Then
                _colli = New belnetor.OfficeLine.Integration.Colli
            End If
            Return _colli
        End Get
        Set(value As belnetor.OfficeLine.Integration.Colli)
            ' Marks dirty when no colli existed before or the new one is not Equal to the old one;
            ' assigning Nothing is accepted, and the next read then creates a fresh empty Colli.
            If _colli Is Nothing Then
                _dirty = True
            ElseIf (Not Me.Colli.Equals(value)) Then
                _dirty = True
            End If
            _colli = value
        End Set
    End Property

    Public Property RowGuid As String
        Get
            Return _rowGuid
        End Get
        Set(value As String)
            ' Uses the VB string operator, which treats Nothing and "" as equal, so switching
            ' between them does not mark the row dirty; an existing dirty flag is never cleared
            ' here.
            _dirty = _dirty Or (value <> _rowGuid)
            _rowGuid = value
        End Set
    End Property

    Public ReadOnly Property GarritixProperties As Renlarex.OfficeLine.Shared.ParameterBag
        Get
            If (_garritixProperties Is Nothing) Then
                _garritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag()
            End If
            Return _garritixProperties
        End Get
    End Property

#End Region

#Region "Fehlermeldungen und Warnungen"

    Public ReadOnly Property Errors As MDEApplicationStateInfo
        Get
            ' The bag's caption comes from ToColliString at first access: a row whose colli ID is
            ' still 0 gets an empty caption, and setting the ID or the parent later changes
            ' neither the caption nor the chaining.
            Dim parentErrorBag As MDEApplicationStateInfo = Nothing

            If _errors Is Nothing Then
                If Not Me.Parent Is Nothing Then
                    parentErrorBag = Me.Parent.Errors
                End If
                _errors = New MDEApplicationStateInfo(parentErrorBag, Me.ToColliString())
            End If
            Return _errors
        End Get
    End Property

    Public ReadOnly Property istFehler() As Boolean
        Get
            ' True as soon as the bag holds one or more errors; reading this creates the bag if
            ' needed.
            Return Me.Errors.NumberOfErrors > 0
        End Get
    End Property

    Public ReadOnly Property istWarnung() As Boolean
        Get
            Return Me.Errors.NumberOfWarnings > 0
        End Get
    End Property

    ''' <summary>
    ''' Joins the warning texts with del placed only between entries; for two warnings "A" and "B"
    ''' the default gives "A", a line break, "B", and no warnings give "".
    ''' </summary>
    Public ReadOnly Property Warnungen(Optional ByVal del As String = ControlChars.NewLine) As String
        Get
            Dim item As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem
            Dim sb As New System.Text.StringBuilder

            For Each item In Me.Errors.Warnings
                If sb.Length > 0 Then sb.Append(del)
                sb.Append(item.Description)
            Next item

            Return sb.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Joins the error texts in the same way as Warnungen, giving "" when there are none.
    ''' </summary>
    Public ReadOnly Property Fehler(Optional ByVal del As String = ControlChars.NewLine) As String
        Get
            Dim item As Renlarex.OfficeLine.Shared.ApplicationStateInfoItem
            Dim sb As New System.Text.StringBuilder

            For Each item In Me.Errors.Errors
                If sb.Length > 0 Then sb.Append(del)
                sb.Append(item.Description)
            Next item

            Return sb.ToString()
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Stores the client for later database calls; the catch only rethrows, so the result is True
    ''' whenever the method returns.
    ''' </summary>
    Public Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant) As Boolean
        Try
            _man = man
            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Overrides Function ToString() As String
        ' IDs of 0 or less count as unset; ID 17 gives "17", ID 0 gives "".
        If Me.MdeBelPosPalColliID > 0 Then
            Return String.Format("{0}", Me.MdeBelPosPalColliID)
        Else
            Return String.Empty
        End If
    End Function

    Public Function ToColliString() As String
        If Me.MdeBelPosPalColliID > 0 Then
            ' Caption used for the error bag; GRAI is read from the Colli, so an ID of 0 yields ""
            ' without touching GRAI.
            Return String.Format("ColliID {0} (GRAY: {1})", Me.MdeBelPosPalColliID, Me.Colli.GRAI)
        Else
            Return String.Empty
        End If
    End Function

#Region "DB-Funktionen"

    ''' <summary>
    ''' In archive mode the given change number is stored first, so the provider writes it with the
    ''' row; in other modes the existing number stays as it is.
    ''' </summary>
    Public Function Save(lSaveMode As MdeEnum.MDE_SAVE_MODE, aenderungsNummer As Integer) As Boolean
        If lSaveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Me.AenderungsNummer = aenderungsNummer
        End If

        MdeBelegPositionReferenzPalColliDataProvider.Save(_man, Me, lSaveMode)

        ' Cleared only after the provider returns, so an exception from the write leaves the row
        ' dirty.
        _dirty = False
        Return True
    End Function

    Public Function Load(machId As String, sessionId As Integer, belegID As Integer, belPosID As Integer, mdeBelPosPalID As Integer, mdeBelPosPalColliID As Integer, referenzBelPosId As Integer, referenzBelPosStId As Integer, lSaveMode As MdeEnum.MDE_SAVE_MODE, aenderungsNummer As Integer) As Boolean
        ' Always throws; rows are loaded through
        ' MdeBelegPositionReferenzPalColliDataProvider.LoadMdeBelPosRefPalCollis, which fills them
        ' via ReadKeys.
        Throw New NotSupportedException("Load ist veraltet. MdeBelegPositionReferenzPalColliDataProvider.LoadMdeBelPosRefPalCollis() verwenden.")
    End Function

    ''' <summary>
    ''' Copies the key columns of the current reader row into the fields without marking the row
    ''' dirty; parent, RowGuid and Colli content other than its ID are left as they are.
    ''' </summary>
    Friend Function ReadKeys(reader As Renlarex.OfficeLine.Data.IGenericReader, saveMode As MdeEnum.MDE_SAVE_MODE) As Boolean
        _machineID = reader.GetString("MachineID")
        _sessionID = reader.GetInt32("SessionID")
        _mdeBelID = reader.GetInt64("MdeBelID")
        _mdeBelPosId = reader.GetInt32("MdeBelPosID")
        _mdeBelPosPalId = reader.GetInt32("MdeBelPosPalID")
        _referenzBelPosId = reader.GetInt32("ReferenzBelPosID")
        _referenzBelPosStId = reader.GetInt32("ReferenzBelPosStID")
        ' Goes through the property so the ID lands in Colli.ColliId; this marks the row dirty
        ' when the value differs from the one held before.
        Me.MdeBelPosPalColliID = reader.GetInt32("MdeBelPosPalColliID")

        ' The AenderungsNr column is read only in archive mode, so other modes keep the previous
        ' change number.
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            _aenderungsNummer = reader.GetInt32("AenderungsNr")
        End If

    End Function

    Public Sub Clear()
        Try
            ' Resets the keys to empty values; parent, client and change number are left as they
            ' are.
            _machineID = String.Empty
            _sessionID = 0
            _mdeBelID = 0
            _mdeBelPosId = 0
            _mdeBelPosPalId = 0
            _referenzBelPosId = 0
            _referenzBelPosStId = 0
            ' The existing Colli object is cleared in place rather than replaced, so references
            ' held elsewhere (for example in a ColliCollection) keep pointing at the same object.
            If (Not _colli Is Nothing) Then
                Me.Colli.Clear()
            End If
            _rowGuid = String.Empty
            ' Ends with _errors set to Nothing, so the next Errors access builds a new bag chained
            ' to the parent.
            _errors = New MDEApplicationStateInfo(Nothing, Me.ToString())
            If Not _errors Is Nothing Then
                _errors.Clear()
                _errors = Nothing
            End If
            _dirty = False
        Catch ex As Exception
            ' Failures are written to Errors, which rebuilds the bag if it was already released
            ' above.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the shared message bag and marks the row dirty so the change is written on the next
    ''' save.
    ''' </summary>
    Public Sub ClearFehler()
        Me.Errors.Clear()
        _dirty = True
    End Sub

    Public Function Delete() As Boolean
        Dim cmdText As String

        ' Deletes the one row whose client and full composite key match the current field values;
        ' the colli ID comes from Colli, and when no row matches, the command changes nothing.
        cmdText = "DELETE FROM abaMdeBelegePositionenReferenzPalCollis" & String.Empty
        cmdText &= " WHERE (Mandant = " & _man.Id & ")"
        cmdText &= " AND (MachineID = " & Renlarex.Core.Tools.SqlStrings.ToSqlString(_machineID) & ")"
        cmdText &= " AND (SessionId = " & _sessionID & ")"
        cmdText &= " AND (MdeBelID = " & _mdeBelID & ")"
        cmdText &= " AND (MdeBelPosId = " & _mdeBelPosId & ")"
        cmdText &= " AND (MdeBelPosPalID = " & _mdeBelPosPalId & ")"
        cmdText &= " AND (MdeBelPosPalColliID = " & Me.MdeBelPosPalColliID & ")"
        cmdText &= " AND (ReferenzBelPosId = " & _referenzBelPosId & ")"
        cmdText &= " AND (ReferenzBelPosStId = " & _referenzBelPosStId & ")"

        _man.MainDevice.GenericConnection.ExecuteNonQuery(cmdText)
        Return True
    End Function

#End Region

    ''' <summary>
    ''' With onlyInfos True only reference IDs, Colli content, messages and change number are taken
    ''' over, so this row keeps its own key; with False the key and a non-empty RowGuid are copied
    ''' as well.
    ''' </summary>
    Public Sub CopyValues(ByVal source As MdePositionRefPalColli, ByVal onlyInfos As Boolean)
        Try
            If source Is Nothing Then Exit Sub
            Dim src As MdePositionRefPalColli

            src = source
            If onlyInfos = False Then
                ' An empty source RowGuid never overwrites an existing one.
                If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(src.RowGuid) Then
                    Me.RowGuid = src.RowGuid
                End If

                ' Property setters are used so that the Dirty flag follows the real changes.
                Me.MachineID = src.MachineID
                Me.SessionID = src.SessionID
                Me.MdeBelID = src.MdeBelID
                Me.MdeBelPosId = src.MdeBelPosId
                Me.MdeBelPosPalID = src.MdeBelPosPalID
                Me.MdeBelPosPalColliID = src.MdeBelPosPalColliID
            End If
            Me.ReferenzBelPosId = src.ReferenzBelPosId
            Me.ReferenzBelPosStId = src.ReferenzBelPosStId
            src.Colli.CopyTo(Me.Colli, True)
            src.Errors.CopyTo(Me.Errors)
            ' Assigned to the field directly, so the change number alone never marks the row
            ' dirty.
            _aenderungsNummer = src.AenderungsNummer
            src = Nothing
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Compares the full key and the Colli, but neither RowGuid nor change number; Nothing gives
    ''' False and the same instance gives True.
    ''' </summary>
    Public Function Equal(ByVal posRefPalColli As MdePositionRefPalColli) As Boolean
        Try
            If (posRefPalColli Is Nothing) Then Return False
            If (Me Is posRefPalColli) Then Return True
            Dim result As Boolean
            Dim other As MdePositionRefPalColli

            other = posRefPalColli
            ' VB string comparison, so a MachineID of Nothing equals "".
            result = (Me.MachineID = other.MachineID)
            result = result And (Me.SessionID = other.SessionID)
            result = result And (Me.MdeBelID = other.MdeBelID)
            result = result And (Me.MdeBelPosId = other.MdeBelPosId)
            result = result And (Me.MdeBelPosPalID = other.MdeBelPosPalID)
            result = result And (Me.MdeBelPosPalColliID = other.MdeBelPosPalColliID)
            result = result And (Me.ReferenzBelPosId = other.ReferenzBelPosId)
            result = result And (Me.ReferenzBelPosStId = other.ReferenzBelPosStId)
            result = result And Me.Colli.Equals(other.Colli)
            other = Nothing

            Return result
        Catch ex As Exception
            ' After logging, the function returns the default False.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Me.Errors)
        End Try
    End Function

    Public Sub SetParent(ByVal parent As MdePositionRefPal)
        ' Goes through the Parent property, so the row is always marked dirty.
        Me.Parent = parent
    End Sub

#Region "IDisposable Support"

    Private Sub DisposeObjects()
        ' Clears Colli and the error bag as well as dropping the references, so anything still
        ' sharing those objects sees them emptied.
        _man = Nothing

        _parent = Nothing

        If Me._colli IsNot Nothing Then
            Me._colli.Clear()
            Me._colli = Nothing
        End If

        If _errors IsNot Nothing Then
            Me._errors.Clear()
            Me._errors = Nothing
        End If
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Cleanup runs only for an explicit Dispose; the class declares no finalizer, so
        ' Dispose(False) does nothing here.
        If disposing Then
            DisposeObjects()
        End If
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) oben ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

''' <summary>
''' Collection of colli rows that mirrors each row's Colli in a ColliCollection; only the Shadows
''' methods below keep the two in step, while calls made through a base-class reference change only
''' the base list.
''' </summary>
Public Class MdePosRefPalCollis
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, belnetor.OfficeLine.Wawi.MDE.MdePositionRefPalColli)
    Private _parent As MdePositionRefPal = Nothing
    Private _collis As belnetor.OfficeLine.Integration.ColliCollection

    Protected Overrides Function GetKeyForItem(item As belnetor.OfficeLine.Wawi.MDE.MdePositionRefPalColli) As String
        ' Every item gets a new random key, so items cannot be found by key; callers reach them by
        ' index or by reference.
        Return Guid.NewGuid().ToString()
    End Function

    Public Shadows Sub Add(ByVal item As belnetor.OfficeLine.Wawi.MDE.MdePositionRefPalColli)
        ' The Colli is added before the row, so _collis and the base list stay in the same order.
        _collis.Add(item.Colli)
        MyBase.Add(item)
    End Sub

    Public Shadows Sub RemoveAt(ByVal index As Integer)
        Try
            ' Errors from a bad index or from _collis are swallowed here; the base RemoveAt below
            ' then throws for an out-of-range index.
            Dim item As belnetor.OfficeLine.Wawi.MDE.MdePositionRefPalColli = Me(index)
            _collis.Remove(item.Colli)
            item = Nothing
        Catch ex As Exception
        End Try
        MyBase.RemoveAt(index)
    End Sub

    Public Shadows Function Remove(ByVal item As belnetor.OfficeLine.Wawi.MDE.MdePositionRefPalColli) As Boolean
        Try
            ' Failures removing the Colli are ignored; the result comes from the base list alone.
            _collis.Remove(item.Colli)
        Catch ex As Exception
        End Try
        Return MyBase.Remove(item)
    End Function

    Public ReadOnly Property ToColliCollection As belnetor.OfficeLine.Integration.ColliCollection
        Get
            Return _collis
        End Get
    End Property

    Public Sub New(ByVal parent As MdePositionRefPal)
        ' Nothing selects the default string comparer, and a threshold of -1 stops KeyedCollection
        ' from ever building its key dictionary.
        MyBase.New(Nothing, -1)
        If (parent Is Nothing) Then
            Throw New ArgumentNullException("parent")
        End If

        _parent = parent
        _collis = New belnetor.OfficeLine.Integration.ColliCollection
    End Sub

    Public Overloads Sub Clear()
        ' Empties the mirrored ColliCollection before the base list.
        If ((_collis IsNot Nothing)) Then Me._collis.Clear()
        MyBase.Clear()
    End Sub

End Class

''' <summary>
''' Batch helpers that forward to ChargenIntegrationFactory or query ELBELORChargen directly,
''' filtering by AuspraegungID only when the client's table has that column.
''' </summary>
Public Class MdeChargenFunctions

    ''' <summary>
    ''' Verfallsdatum, langtext and produktionsdatum are passed ByRef, so the factory's changes to
    ''' them reach the caller.
    ''' </summary>
    Public Shared Function CreateCharge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal chargeDefault As String, ByRef verfallsdatum As DateTime, ByRef langtext As String, ByVal maschinennummer As String, ByVal faid As Integer, ByVal schichtId As Integer, ByRef produktionsdatum As DateTime, noRecalc As Boolean, userProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, Optional ByVal etikettSpool As Boolean = True) As String
        Return ChargenIntegrationFactory.CreateCharge(man, artikel, chargeDefault, verfallsdatum, langtext, maschinennummer, faid, schichtId, produktionsdatum, noRecalc, userProperties, errors, etikettSpool)
    End Function

    Public Shared Function InsertCharge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal charge As String, ByVal verfallsdatum As DateTime, ByVal langtext As String, ByVal maschinennummer As String, ByVal faid As Integer, ByVal schichtId As Integer, ByRef produktionsdatum As DateTime, ByVal userProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection, ByRef errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Return ChargenIntegrationFactory.InsertCharge(man, artikel, charge, verfallsdatum, langtext, maschinennummer, faid, schichtId, produktionsdatum, userProperties, errors)
    End Function

    ''' <summary>
    ''' Overload that creates a new batch number for an article variant and production order,
    ''' returning the number as a string.
    ''' </summary>
    Public Shared Function CreateCharge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal verfallsdatum As DateTime, ByVal faBelId As Integer, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As String
        Return ChargenIntegrationFactory.CreateCharge(man, artikel, auspraegungId, verfallsdatum, faBelId, errors)
    End Function

    Public Shared Function CreateCharge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal verfallsdatum As DateTime, ByVal faBelId As Integer, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Return ChargenIntegrationFactory.CreateCharge(man, artikel, auspraegungId, charge, verfallsdatum, faBelId, errors)
    End Function

    Public Shared Function InsertCharge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal verfallsdatum As DateTime, ByVal faBelId As Integer, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Return ChargenIntegrationFactory.InsertCharge(man, artikel, auspraegungId, charge, verfallsdatum, faBelId, errors)
    End Function

    ''' <summary>
    ''' Looks up whether ELBELORChargen has an AuspraegungID column and caches the answer per client
    ''' in its ParameterBag. Only the first call per client touches the database.
    ''' </summary>
    Public Shared Function ChargeMitArtikelVarianten(man As Renlarex.OfficeLine.Engine.Mandant) As Boolean
        'Um kompatibel zu bleiben, prüfen wir die Tabellenstrukur, ob bereits die Spalte AuspraegungId existiert. 
        Dim result As Boolean

        ' Cached result: only the first call for a client runs the probe below.
        If man.ParameterBag.ExistParameter("ChargeMitArtikelVarianten") Then
            Return man.ParameterBag.ShortValues("ChargeMitArtikelVarianten")
        Else
            result = False
            Try
                ' The 1=2 condition never matches, so the query only tests that the column can be
                ' referenced; an exception means the column is missing and the result stays False.
                man.MainDevice.GenericConnection.Lookup.RowExists("AuspraegungID", "ELBELORChargen", "1=2")
                result = True
            Catch ex As Exception
                result = False
            End Try

            ' Stores the result for the client, and later calls return this stored value.
            man.ParameterBag.ShortValues("ChargeMitArtikelVarianten") = result
        End If

        Return result
    End Function

    Public Shared Function ChargeExists(man As Renlarex.OfficeLine.Engine.Mandant, artikelnummer As String, auspraegungId As Integer, charge As String) As Boolean
        Dim sb As System.Text.StringBuilder

        sb = New System.Text.StringBuilder
        ' Filters by client, article and batch; the variant filter is added only when the table
        ' has the AuspraegungID column, otherwise auspraegungId is ignored.
        sb.AppendFormat("(Mandant = {0})", man.Id)
        sb.AppendFormat(" AND (Artikel = {0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer))
        sb.AppendFormat(" AND (Charge = {0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(charge))
        If ChargeMitArtikelVarianten(man) Then
            sb.AppendFormat(" AND (AuspraegungID = {0})", auspraegungId)
        End If
        Return man.MainDevice.Lookup.RowExists("Charge", "ELBELORChargen", sb.ToString())
    End Function

    Public Shared Function CloneCharge(man As Renlarex.OfficeLine.Engine.Mandant, artikel As String, auspraegungId As Integer,
                                       charge As String, chargeClone As String, verfallsdatumClone As DateTime?) As Boolean
        Dim savedChargenItem As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem
        Dim existChargenItem As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem
        Dim withAusp As Boolean

        ' Empty article, source batch or target batch numbers are rejected before the database is
        ' touched.
        If (String.IsNullOrEmpty(artikel)) Then
            Throw New ArgumentNullException("artikel")
        End If
        If (String.IsNullOrEmpty(charge)) Then
            Throw New ArgumentNullException("charge")
        End If
        If (String.IsNullOrEmpty(chargeClone)) Then
            Throw New ArgumentNullException("chargeClone")
        End If

        Try
            withAusp = ChargeMitArtikelVarianten(man)
            ' Loads the source batch, passing the column check so the lookup matches the table
            ' layout.
            existChargenItem = belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItemDataProvider.GetItem(man, artikel, auspraegungId, charge, withAusp)
            If ((existChargenItem IsNot Nothing)) Then
                ' The copy is created under the new batch number and takes the source values
                ' through CopyTo, then optionally a new expiry date.
                savedChargenItem = New belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem(man, artikel, auspraegungId, chargeClone)

                existChargenItem.CopyTo(savedChargenItem, True, True)
                If verfallsdatumClone.HasValue Then
                    savedChargenItem.Verfallsdatum = verfallsdatumClone.Value
                End If
                belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItemDataProvider.Save(man, savedChargenItem)
                Return True
            Else
                ' A missing source batch returns False and writes nothing; database exceptions
                ' propagate to the caller.
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Shared Function ChargeGetVerfallsdatum(man As Renlarex.OfficeLine.Engine.Mandant, artikelnummer As String, auspraegungId As Integer, charge As String) As DateTime
        Dim sb As System.Text.StringBuilder
        Dim whereClause As String

        sb = New System.Text.StringBuilder
        sb.AppendFormat("(Mandant = {0})", man.Id)
        sb.AppendFormat(" AND (Artikel = {0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer))
        sb.AppendFormat(" AND (Charge = {0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(charge))
        If ChargeMitArtikelVarianten(man) Then
            sb.AppendFormat(" AND (AuspraegungID = {0})", auspraegungId)
        End If
        whereClause = sb.ToString()

        ' The looked-up value goes through ConversionHelper.ToDateTime, so no matching row yields
        ' whatever that helper returns for a missing value.
        Return Renlarex.Core.Tools.ConversionHelper.ToDateTime(man.MainDevice.Lookup.GetValue("Verfallsdatum", "ELBELORChargen", whereClause))
    End Function

    Public Shared Sub ChargeFreigeben(man As Renlarex.OfficeLine.Engine.Mandant, artikel As String, auspraegungId As Integer,
                                       charge As String, errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
        If (String.IsNullOrEmpty(artikel)) Then
            Throw New ArgumentNullException("artikel")
        End If
        If (String.IsNullOrEmpty(charge)) Then
            Throw New ArgumentNullException("charge")
        End If

        ' Picks the variant-aware release when the column exists, otherwise the overload without
        ' auspraegungId.
        If ChargeMitArtikelVarianten(man) Then
            ChargenIntegrationFactory.ChargeFreigeben(man, artikel, auspraegungId, charge, errors)
        Else
            ChargenIntegrationFactory.ChargeFreigeben(man, artikel, charge, errors)
        End If
    End Sub

    Public Shared Function FreigabeStatusCharge(man As Renlarex.OfficeLine.Engine.Mandant, artikel As String, auspraegungId As Integer, charge As String) As belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS
        Dim whereClause As String
        Dim val As belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS

        If (String.IsNullOrEmpty(artikel)) Then
            Throw New ArgumentNullException("artikel")
        End If
        If (String.IsNullOrEmpty(charge)) Then
            Throw New ArgumentNullException("charge")
        End If

        If ChargeMitArtikelVarianten(man) Then
            ' Both WHERE clauses share client, article and batch filters; only the first adds the
            ' variant.
            whereClause = String.Format("Mandant = {0} AND Artikel = {1} AND AuspraegungID = {2} AND Charge = {3}",
                                        man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(artikel), auspraegungId, Renlarex.Core.Tools.SqlStrings.ToSqlString(charge))
        Else
            whereClause = String.Format("Mandant = {0} AND Artikel = {1} AND Charge = {2}",
                                        man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(artikel), Renlarex.Core.Tools.SqlStrings.ToSqlString(charge))
        End If
        ' The Int16 status column is converted to the release-status enum.
        val = man.MainDevice.Lookup.GetInt16("abaFreigabeStatus", "ELBELORChargen", whereClause.ToString())

        Return val
    End Function

    Public Shared Function ChargenWareneinsatzVorhanden(man As Renlarex.OfficeLine.Engine.Mandant,
                                                        artikel As String, auspraegungId As Integer, charge As String,
                                                        weArtikel As String, weAuspraegungId As Integer, weCharge As String) As Boolean
        ' Any empty article or batch number on either side returns False without querying.
        If Renlarex.Core.Tools.Info.IsNullOrEmpty(artikel) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(charge) Then
            Return False
        ElseIf Renlarex.Core.Tools.Info.IsNullOrEmpty(weArtikel) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(weCharge) Then
            Return False
        Else
            If ChargeMitArtikelVarianten(man) Then
                Return ChargenIntegrationFactory.ChargenWareneinsatzVorhanden(man,
                           artikel, auspraegungId, charge, weArtikel, weAuspraegungId, weCharge)
            Else
                Return ChargenIntegrationFactory.ChargenWareneinsatzVorhanden(man,
                           artikel, charge, weArtikel, weCharge)
            End If
        End If
    End Function

    Public Shared Function InsertWareneinsatzCharge(man As Renlarex.OfficeLine.Engine.Mandant,
                                                    artikel As String, auspraegungId As Integer, charge As String,
                                                    weArtikel As String, weAuspraegungId As Integer, weCharge As String,
                                                    arbeitsplatz As String, datum As Date, bemerkungen As String, machineId As String, wareneinsatzId As Integer) As Boolean
        ' Same guard as ChargenWareneinsatzVorhanden: nothing is inserted and False is returned
        ' when an article or batch number is missing.
        If Renlarex.Core.Tools.Info.IsNullOrEmpty(artikel) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(charge) Then
            Return False
        ElseIf Renlarex.Core.Tools.Info.IsNullOrEmpty(weArtikel) OrElse Renlarex.Core.Tools.Info.IsNullOrEmpty(weCharge) Then
            Return False
        Else
            If ChargeMitArtikelVarianten(man) Then
                Return ChargenIntegrationFactory.InsertWareneinsatzCharge(man,
                           artikel, auspraegungId, charge, weArtikel, weAuspraegungId, weCharge, arbeitsplatz, datum, bemerkungen, machineId, wareneinsatzId)
            Else
                Return ChargenIntegrationFactory.InsertWareneinsatzCharge(man,
                           artikel, charge, weArtikel, weCharge, arbeitsplatz, datum, bemerkungen, machineId, wareneinsatzId)
            End If
        End If
    End Function

    Public Shared Function FertigungsArtikelMitMaterialChargeVerwenden(man As Renlarex.OfficeLine.Engine.Mandant, artikelnummer As String) As Boolean
        Dim provider As belnetor.OfficeLine.Integration.Chargen.IChargenDataProvider
        Dim result As Boolean

        ' A new data provider is created from the factory for each call.
        provider = ChargenIntegrationFactory.CreateChargenDataProvider()
        result = provider.FertigungsArtikelMitMaterialChargeVerwenden(man, artikelnummer)
        Return result
    End Function

    Public Shared Function RessourcenPositionMitMaterialCharge(man As Renlarex.OfficeLine.Engine.Mandant, ressourcennummer As String, fertigungsArtikelnummer As String, variante As String) As Boolean
        Dim provider As belnetor.OfficeLine.Integration.Chargen.IChargenDataProvider
        Dim result As Boolean

        ' A new provider is created for each call, as in
        ' FertigungsArtikelMitMaterialChargeVerwenden.
        provider = ChargenIntegrationFactory.CreateChargenDataProvider()
        result = provider.RessourcenPositionMitMaterialCharge(man, ressourcennummer, fertigungsArtikelnummer, variante)
        Return result
    End Function

    ''' <summary>
    ''' Gives a position reference a single batch unless it already has one: it first uses the
    ''' production order's user field USER_ChargePalVorlage, then falls back to a number from the
    ''' factory.
    ''' </summary>
    Public Shared Sub CreateCharge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdePosRef As MdePositionReferenz)
        Dim newChargenNummer As String = String.Empty
        'Falls Chargennummer nicht vorgegeben wird, wird über das Chargennummern-Kreis ein neue gebildet
        Dim faid As Integer
        Dim faBel As Renlarex.OfficeLine.Data.Entities.Main.PpsFaBelegeItem

        If mdePosRef.Chargen.Count > 0 Then
            Exit Sub
        End If

        newChargenNummer = String.Empty
        ' The production order is the grandparent's FaBelID, or the reference document ID when
        ' that is -1; for example FaBelID -1 and ReferenzBelId 4711 give faid 4711.
        faid = If(mdePosRef.Parent.Parent.FaBelID = -1, mdePosRef.ReferenzBelId, mdePosRef.Parent.Parent.FaBelID)
        faBel = man.MainDevice.Entities.PpsFaBelege.GetItem(faid, man.Id)
        ' A missing order leaves the number empty, and any exception reading the user field is
        ' swallowed so the fallback below runs.
        Try
            If (faBel IsNot Nothing) Then
                newChargenNummer = Renlarex.Core.Tools.ConversionHelper.ToString(faBel.UserDefinedFields.Item("USER_ChargePalVorlage").Value)
            End If
        Catch ex As Exception

        End Try

        If String.IsNullOrWhiteSpace(newChargenNummer) Then
            ' Errors from batch creation go to the grandparent's error bag; the expiry passed is
            ' Date.FromOADate(0).
            newChargenNummer = ChargenIntegrationFactory.CreateCharge(man, mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID, Date.FromOADate(0), faid, mdePosRef.Parent.Parent.Errors)
        End If

        ' If neither source produced a number, the position is left without a batch.
        If String.IsNullOrWhiteSpace(newChargenNummer) = True Then
            Exit Sub
        End If

        mdePosRef.AddMdePositionCharge(newChargenNummer)

        ' The new batch is the only entry at this point (the method exits early otherwise), so
        ' index 0 receives the position's full base quantity.
        mdePosRef.MdePosRefChargen(0).Menge = mdePosRef.MengeBasis
    End Sub

End Class
