' Holds one analysis characteristic of a Mandant in memory, mirroring a row of abaAnalysenMerkmale
' plus its per-language names from abaAnalysenMerkmalBezeichnung. Initialize has to run first,
' because Load, Save, Delete, SetAnzeigeIndex and the Size setter all use the stored Mandant for
' its Id and its MainDevice connection. Load fills the fields, property setters and the Set
' methods change them and raise the dirty flag, and Save writes the main row back as UPDATE or
' INSERT and clears the flag. Delete removes the dependent rows before the main row. Most methods
' hand unexpected exceptions to CatchException and report False instead of throwing.
Imports Renlarex.Core.Tools
Imports Renlarex.Shared.Core
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

Public Class abaAnalysenMerkmal
    ''' <summary>
    ''' Prefix for the error source, giving texts such as "abaAnalysenMerkmal::Delete".
    ''' </summary>
    Private Const _modulname As String = "abaAnalysenMerkmal"
    ''' <summary>
    ''' Set by Initialize and reset to Nothing by Dispose; its Id restricts every statement to this
    ''' Mandant.
    ''' </summary>
    Private _man As Mandant
    Private _merkmalID As Integer
    Private _bezeichnung As String
    Private _merkmalGruppe As Integer
    Private _anzeigeIndex As Integer
    ''' <summary>
    ''' Decimal places; SetType resets it to 0 for every type except olDecimal.
    ''' </summary>
    Private _nks As Short
    ''' <summary>
    ''' Only Load, CopyValues and SetType change it, because the Type property has no setter.
    ''' </summary>
    Private _type As obvetorEnum.olUserType
    ''' <summary>
    ''' Field length; SetType resets it to 0 for every type except olString, and the setter caps it
    ''' at the Mandant maximum.
    ''' </summary>
    Private _size As Integer
    ''' <summary>
    ''' The three combobox fields are changed together through SetComboboxMode.
    ''' </summary>
    Private _comboBoxMode As abaEnum.AnalysenComboboxModes
    Private _comboBoxSource As String
    Private _comboBoxLimitToList As Boolean
    Private _nullable As Boolean
    Private _mitProbenPalette As Boolean
    Private _mitProbenQuelle As Boolean
    ''' <summary>
    ''' SetType and Save force this to False for olBoolean and olString types.
    ''' </summary>
    Private _istBewertungRelativ As Boolean
    ''' <summary>
    ''' Raised by setters only on a real change; Clear, Load and Save reset it.
    ''' </summary>
    Private _dirty As Boolean
    ''' <summary>
    ''' Keyed by the Sprache column, with the localized Bezeichnung as value.
    ''' </summary>
    Private _bezeichnungen As Dictionary(Of String, String)
    ''' <summary>
    ''' Clear starts new records as active.
    ''' </summary>
    Private _aktiv As Boolean

    Public Property MerkmalID() As Integer
        Get
            Return _merkmalID
        End Get
        Set(ByVal value As Integer)
            ' Comparing first keeps Dirty False when the same value is assigned again, so
            ' CopyValues from an identical source leaves the object clean.
            If value <> _merkmalID Then
                _merkmalID = value
                _dirty = True
            End If
        End Set
    End Property
    Public Property Bezeichnung() As String
        Get
            Return _bezeichnung
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so switching
            ' between them does not mark the object dirty.
            If value <> _bezeichnung Then
                _bezeichnung = value
                _dirty = True
            End If
        End Set
    End Property
    Public Property Bezeichnungen() As Dictionary(Of String, String)
        Get
            ' Created on demand so callers and the Add loops in Load and CopyValues never see
            ' Nothing, even after Dispose or after the setter was given Nothing.
            If _bezeichnungen Is Nothing Then _bezeichnungen = New Dictionary(Of String, String)
            Return _bezeichnungen
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            ' Unlike the other setters this marks dirty without comparing and keeps the caller's
            ' dictionary instance itself, so later edits by the caller show up here.
            _bezeichnungen = value
            _dirty = True
        End Set
    End Property
    ''' <summary>
    ''' Read-only so that type changes go through SetType, which also resets Size, Nks and the
    ''' relative flag.
    ''' </summary>
    Public ReadOnly Property Type() As obvetorEnum.olUserType
        Get
            Return _type
        End Get
    End Property
    Public Property MerkmalGruppe() As Integer
        Get
            Return _merkmalGruppe
        End Get
        Set(ByVal value As Integer)
            If value <> _merkmalGruppe Then
                _merkmalGruppe = value
                _dirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Changed through SetAnzeigeIndex, which also moves other characteristics out of the way.
    ''' </summary>
    Public ReadOnly Property AnzeigeIndex() As Integer
        Get
            Return _anzeigeIndex
        End Get
    End Property
    Public Property Size() As Integer
        Get
            Return _size
        End Get
        Set(ByVal value As Integer)
            If value <> _size Then
                ' The maximum comes from BasicFunctions for the current Mandant, so Initialize
                ' must have run; assigning the current value skips the check. Example: with a
                ' maximum of 50, assigning 60 throws ApplicationException and leaves both Size and
                ' Dirty as they were.
                Dim max As Integer = BasicFunctions.AnalyseGetMaxFieldSize(_man)
                If value > max Then
                    Throw New System.ApplicationException( _
                              String.Format(My.Resources.NLS_MaxFieldLength, max))
                End If
                _size = value
                _dirty = True
            End If
        End Set
    End Property
    Public Property Nks() As Short
        Get
            Return _nks
        End Get
        Set(ByVal value As Short)
            If value <> _nks Then
                _nks = value
                _dirty = True
            End If
        End Set
    End Property
    Public Property Nullable() As Boolean
        Get
            Return _nullable
        End Get
        Set(ByVal value As Boolean)
            If value <> _nullable Then
                _nullable = value
                _dirty = True
            End If
        End Set
    End Property
    Public ReadOnly Property ComboBoxMode() As abaEnum.AnalysenComboboxModes
        Get
            Return _comboBoxMode
        End Get
    End Property
    Public ReadOnly Property ComboBoxLimitToList() As Boolean
        Get
            Return _comboBoxLimitToList
        End Get
    End Property
    Public ReadOnly Property ComboBoxSource() As String
        Get
            Return _comboBoxSource
        End Get
    End Property
    Public Property MitProbenPalette() As Boolean
        Get
            Return _mitProbenPalette
        End Get
        Set(ByVal value As Boolean)
            If value <> _mitProbenPalette Then
                _mitProbenPalette = value
                _dirty = True
            End If
        End Set
    End Property
    Public Property MitProbenQuelle() As Boolean
        Get
            Return _mitProbenQuelle
        End Get
        Set(ByVal value As Boolean)
            If value <> _mitProbenQuelle Then
                _mitProbenQuelle = value
                _dirty = True
            End If
        End Set
    End Property
    Public Property IstBewertungRelativ() As Boolean
        Get
            Return _istBewertungRelativ
        End Get
        Set(ByVal value As Boolean)
            If value <> _istBewertungRelativ Then
                _istBewertungRelativ = value
                _dirty = True
            End If
        End Set
    End Property
    Public Property Aktiv() As Boolean
        Get
            Return _aktiv
        End Get
        Set(ByVal value As Boolean)
            If value <> _aktiv Then
                _aktiv = value
                _dirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Writable so a caller can reset or force the flag after its own handling; it assigns without
    ''' comparing.
    ''' </summary>
    Public Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal value As Boolean)
            _dirty = value
        End Set
    End Property
    ''' <summary>
    ''' Clear does not touch _man, so it can run before the Mandant is stored; passing Nothing
    ''' throws inside the Try, which turns it into CatchException and a False result.
    ''' </summary>
    Public Function Initialize(ByVal man As Mandant) As Boolean
        Try
            If man Is Nothing Then Throw New ArgumentNullException("Mandant")
            Dim fehler As Boolean = False
            Clear()
            _man = man
            Initialize = Not fehler
        Catch ex As Exception
            CatchException(ex)
            Initialize = False
        End Try
    End Function
    ''' <summary>
    ''' Works on the merkmalID argument, not on _merkmalID, and deletes repetitions, then names,
    ''' then the main row. Each DELETE runs only if the one before succeeded and runs on its own, so
    ''' when a later step fails the earlier rows are already gone; a failure adds error 5202 with
    ''' the step name and makes the result False.
    ''' </summary>
    Public Function Delete(ByVal merkmalID As Integer, ByVal errors As ApplicationStateInfo) As Boolean
        Dim whereClause As New System.Text.StringBuilder()
        Dim sql As New System.Text.StringBuilder()
        Try
            ' Without a caller object the messages go to a local instance the caller never sees.
            If errors Is Nothing Then errors = New ApplicationStateInfo
            Dim fehler As Boolean = False

            ' Wiederholungen des Analysenmerkmals löschen
            If Not fehler Then
                whereClause = New System.Text.StringBuilder()
                ' Values are written straight into the SQL text; Mandant 1 and ID 7 give "(Mandant
                ' = 1) AND (MerkmalID = 7)".
                whereClause.AppendFormat("(Mandant = {0})", _man.Id)
                whereClause.AppendFormat(" AND (MerkmalID = {0})", merkmalID)
                sql = New System.Text.StringBuilder()
                sql.AppendFormat("DELETE FROM {0}", "abaArtikelAnalysenMerkmaleWdh")
                sql.AppendFormat(" WHERE {0}", whereClause.ToString)
                Try
                    DirectCast(_man.MainDevice, GenericDevice) _
                      .GenericConnection _
                      .ExecuteNonQuery(sql.ToString)
                Catch ex As Exception
                    fehler = True
                    errors.AppendErrorWithSource(5202, _
                            String.Format(My.Resources.NLS_DeleteFailed, _
                                         "Analysen-Wiederholungen", _
                                         ex.Message), _
                            _modulname & "::Delete")
                End Try
            End If

            ' Bezeichnungen des Analysenmerkmals löschen
            If Not fehler Then
                whereClause = New System.Text.StringBuilder()
                whereClause.AppendFormat("(Mandant = {0})", _man.Id)
                whereClause.AppendFormat(" AND (MerkmalID = {0})", merkmalID)
                sql = New System.Text.StringBuilder()
                sql.AppendFormat("DELETE FROM {0}", "abaAnalysenMerkmalBezeichnung")
                sql.AppendFormat(" WHERE {0}", whereClause.ToString)
                Try
                    DirectCast(_man.MainDevice, GenericDevice) _
                      .GenericConnection _
                      .ExecuteNonQuery(sql.ToString)
                Catch ex As Exception
                    fehler = True
                    errors.AppendErrorWithSource(5202, _
                            String.Format(My.Resources.NLS_DeleteFailed, _
                                          "Analysen-Bezeichnungen", _
                                          ex.Message), _
                            _modulname & "::Delete")
                End Try
            End If

            ' Analysenmerkmal löschen
            If Not fehler Then
                whereClause = New System.Text.StringBuilder()
                whereClause.AppendFormat("(Mandant = {0})", _man.Id)
                whereClause.AppendFormat(" AND (MerkmalID = {0})", merkmalID)
                sql = New System.Text.StringBuilder()
                sql.AppendFormat("DELETE FROM {0}", "abaAnalysenMerkmale")
                sql.AppendFormat(" WHERE {0}", whereClause.ToString)
                Try
                    DirectCast(_man.MainDevice, GenericDevice) _
                      .GenericConnection _
                      .ExecuteNonQuery(sql.ToString)
                Catch ex As Exception
                    fehler = True
                    errors.AppendErrorWithSource(5202, _
                            String.Format(My.Resources.NLS_DeleteFailed, _
                                          "Analysenmerkmal", _
                                          ex.Message), _
                            _modulname & "::Delete")
                End Try
            End If

            Delete = Not fehler
        Catch ex As Exception
            CatchException(ex)
            Delete = False
        End Try
    End Function

    Public Function Load(ByVal merkmalID As Integer, ByVal errors As ApplicationStateInfo) As Boolean
        ' This check sits before the Try, so an ID of 0 or below reaches the caller as an
        ' ArgumentException instead of a False result.
        If merkmalID <= 0 Then Throw New ArgumentException("merkmalID")
        Dim whereClause As New System.Text.StringBuilder()
        Dim sql As New System.Text.StringBuilder()
        Try
            Dim var As IGenericCommand
            Dim fehler As Boolean = False
            If errors Is Nothing Then errors = New ApplicationStateInfo
            Dim tempMerkmalID As Integer = merkmalID
            ' Clearing first removes names of a previously loaded record, which would otherwise
            ' make the Add calls below fail on repeated languages, and leaves a blank object if
            ' the row is missing.
            Clear()

            ' abaAnalysenMerkmale lesen
            sql = New System.Text.StringBuilder()
            sql.AppendFormat("SELECT * FROM {0}", "abaAnalysenMerkmale")
            sql.Append(" WHERE (Mandant = @Mandant) AND (MerkmalID = @MerkmalID)")
            var = DirectCast(_man.MainDevice, GenericDevice) _
                      .GenericConnection _
                      .CreateSqlStringCommand(sql.ToString)
            ' Unlike Save and Delete, the queries here pass Mandant and ID as typed parameters.
            var.AppendInParameter("Mandant", GetType(Short), _man.Id)
            var.AppendInParameter("MerkmalID", GetType(Integer), tempMerkmalID)
            Using reader As IGenericReader = var.ExecuteReader
                If reader.Read Then
                    ' The ID is taken over only when the row exists; otherwise it stays 0 from
                    ' Clear.
                    _merkmalID = tempMerkmalID
                    _bezeichnung = reader.GetString("Bezeichnung")
                    _anzeigeIndex = reader.GetInt32("AnzeigeIndex")
                    _merkmalGruppe = reader.GetInt32("MerkmalGruppe")
                    _aktiv = reader.GetDBBoolean("Aktiv")
                    _nks = reader.GetInt16("Nks")
                    ' Read as a raw value and cast to the enum; Save writes it back as Int16.
                    _type = CType(reader.GetValue("Type"), obvetorEnum.olUserType)
                    _size = reader.GetInt32("Size")
                    _comboBoxMode = CType(reader.GetInt16("ComboBoxMode"), abaEnum.AnalysenComboboxModes)
                    _comboBoxSource = reader.GetString("ComboBoxSource")
                    _comboBoxLimitToList = reader.GetDBBoolean("ComboBoxLimitToList")
                    _nullable = reader.GetDBBoolean("Nullable")
                    _mitProbenPalette = reader.GetDBBoolean("MitProbenPalette")
                    _mitProbenQuelle = reader.GetDBBoolean("MitProbenQuelle")
                    _istBewertungRelativ = reader.GetDBBoolean("IstBewertungRelativ")
                Else
                    ' A missing main row is noted, but the name rows are still read before the
                    ' error is reported.
                    fehler = True
                End If
            End Using

            ' abaAnalysenMerkmalBezeichnung lesen
            sql = New System.Text.StringBuilder()
            sql.AppendFormat("SELECT * FROM {0}", "abaAnalysenMerkmalBezeichnung")
            sql.Append(" WHERE (Mandant = @Mandant) AND (MerkmalID = @MerkmalID)")
            var = DirectCast(_man.MainDevice, GenericDevice) _
                      .GenericConnection _
                      .CreateSqlStringCommand(sql.ToString)
            var.AppendInParameter("Mandant", GetType(Short), _man.Id)
            var.AppendInParameter("MerkmalID", GetType(Integer), tempMerkmalID)
            Using reader As IGenericReader = var.ExecuteReader
                While reader.Read
                    ' Dictionary.Add throws on a repeated Sprache value; the Catch then returns
                    ' False with the main fields already filled.
                    Bezeichnungen.Add(reader.GetString("Sprache"), reader.GetString("Bezeichnung"))
                End While
            End Using

            If fehler Then
                ' Error 5201 is added with an empty detail text when the main row was not found.
                errors.AppendErrorWithSource(5201, _
                             String.Format(My.Resources.NLS_LoadFailed, _
                                           "Analysenmerkmal", _
                                           ""), _
                             _modulname & "::Load")
            End If

            ' Freshly loaded data counts as unchanged even when the load failed.
            _dirty = False
            Return Not fehler
        Catch ex As Exception
            CatchException(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes only the abaAnalysenMerkmale row; the Bezeichnungen dictionary is not stored here.
    ''' Database errors end in the Catch, so False means an exception occurred, since fehler is
    ''' never set in this method.
    ''' </summary>
    Public Function Save(ByVal errors As ApplicationStateInfo) As Boolean
        Dim whereClause As System.Text.StringBuilder
        Dim sql As New System.Text.StringBuilder()
        Dim col As New System.Text.StringBuilder()
        Dim values As New System.Text.StringBuilder()
        Try
            Dim fehler As Boolean = False
            If errors Is Nothing Then errors = New ApplicationStateInfo

            ' Check
            If _istBewertungRelativ Then
                If (_type = obvetorEnum.olUserType.olBoolean) Or _
                   (_type = obvetorEnum.olUserType.olString) Then
                    _istBewertungRelativ = False
                End If
            End If

            If _merkmalID <= 0 Then
                ' A record without an ID, 0 after Clear, gets one through GetChargenTan; it stays
                ' on the object, so the existence check and the INSERT below use it.
                _merkmalID = GetChargenTan(_man, "abaAnalysenMerkmale", 1)
            End If

            whereClause = New System.Text.StringBuilder()
            whereClause.AppendFormat("(Mandant = {0})", _man.Id)
            whereClause.AppendFormat(" AND (MerkmalID = {0})", _merkmalID)
            ' The existence of a row with this Mandant and ID decides between UPDATE and INSERT.
            If DirectCast(_man.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists("MerkmalID", _
                                                                   "abaAnalysenMerkmale", _
                                                                   whereClause.ToString) Then
                ' UPDATE 
                sql = New System.Text.StringBuilder()
                sql.AppendFormat(" UPDATE {0}", "abaAnalysenMerkmale")
                ' String columns go through SqlStrings.ToSqlString and booleans through
                ' ConversionHelper.ToDBBoolean, matching GetDBBoolean and GetString in Load;
                ' numbers are formatted directly.
                sql.AppendFormat(" SET Bezeichnung = {0}", _
                                 SqlStrings.ToSqlString(_bezeichnung))
                sql.AppendFormat(", AnzeigeIndex = {0}", ConversionHelper.ToInt32(_anzeigeIndex))
                sql.AppendFormat(", MerkmalGruppe = {0}", _merkmalGruppe)
                sql.AppendFormat(", Aktiv = {0}", ConversionHelper.ToDBBoolean(_aktiv))

                sql.AppendFormat(", Nks = {0}", _nks)
                sql.AppendFormat(", Type = {0}", ConversionHelper.ToInt16(_type))
                sql.AppendFormat(", Size = {0}", _size)

                ' Enums are stored as Int16, which Load reads back with GetInt16 for ComboBoxMode.
                sql.AppendFormat(", ComboBoxMode = {0}", ConversionHelper.ToInt16(_comboBoxMode))
                sql.AppendFormat(", ComboBoxSource = {0}", SqlStrings.ToSqlString(_comboBoxSource))
                sql.AppendFormat(", ComboBoxLimitToList = {0}", ConversionHelper.ToDBBoolean(_comboBoxLimitToList))

                sql.AppendFormat(", Nullable = {0}", ConversionHelper.ToDBBoolean(_nullable))

                sql.AppendFormat(", MitProbenPalette = {0}", ConversionHelper.ToDBBoolean(_mitProbenPalette))
                sql.AppendFormat(", MitProbenQuelle = {0}", ConversionHelper.ToDBBoolean(_mitProbenQuelle))
                sql.AppendFormat(", IstBewertungRelativ = {0}", ConversionHelper.ToDBBoolean(_istBewertungRelativ))

                sql.AppendFormat(" WHERE {0}", whereClause.ToString)
                DirectCast(_man.MainDevice, GenericDevice) _
                      .GenericConnection _
                      .ExecuteNonQuery(sql.ToString)
            Else
                ' INSERT
                col = New System.Text.StringBuilder()
                ' The column order here must match the order of the values built below, one value
                ' per column.
                col.Append("Mandant")
                col.Append(", MerkmalID")
                col.Append(", Bezeichnung")
                col.Append(", AnzeigeIndex")
                col.Append(", MerkmalGruppe")
                col.Append(", Aktiv")
                col.Append(", Nks")
                col.Append(", Type")
                col.Append(", Size")
                col.Append(", ComboBoxMode")
                col.Append(", ComboBoxSource")
                col.Append(", ComboBoxLimitToList")
                col.Append(", Nullable")
                col.Append(", MitProbenPalette")
                col.Append(", MitProbenQuelle")
                col.Append(", IstBewertungRelativ")

                values = New System.Text.StringBuilder()
                ' The Mandant Id is converted to Integer and then to text for the first value.
                values.Append(CStr(CInt(_man.Id)))
                values.AppendFormat(", {0}", _merkmalID)
                values.AppendFormat(", {0}", SqlStrings.ToSqlString(_bezeichnung))
                values.AppendFormat(", {0}", _anzeigeIndex)
                values.AppendFormat(", {0}", _merkmalGruppe)
                values.AppendFormat(", {0}", ConversionHelper.ToDBBoolean(_aktiv))

                values.AppendFormat(", {0}", _nks)
                values.AppendFormat(", {0}", ConversionHelper.ToInt16(_type))
                values.AppendFormat(", {0}", _size)

                values.AppendFormat(", {0}", ConversionHelper.ToInt16(_comboBoxMode))
                values.AppendFormat(", {0}", SqlStrings.ToSqlString(_comboBoxSource))
                values.AppendFormat(", {0}", ConversionHelper.ToDBBoolean(_comboBoxLimitToList))

                values.AppendFormat(", {0}", ConversionHelper.ToDBBoolean(_nullable))

                values.AppendFormat(", {0}", ConversionHelper.ToDBBoolean(_mitProbenPalette))
                values.AppendFormat(", {0}", ConversionHelper.ToDBBoolean(_mitProbenQuelle))
                values.AppendFormat(", {0}", ConversionHelper.ToDBBoolean(_istBewertungRelativ))

                sql = New System.Text.StringBuilder()
                sql.AppendFormat("INSERT INTO {0} ({1}) VALUES ({2})", _
                    "abaAnalysenMerkmale", _
                    col.ToString, _
                    values.ToString)
                DirectCast(_man.MainDevice, GenericDevice) _
                      .GenericConnection _
                      .ExecuteNonQuery(sql.ToString)
            End If

            ' After the write the in-memory state matches the database row.
            _dirty = False
            Return Not fehler
        Catch ex As Exception
            CatchException(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets to a new record: no ID, empty names, decimal type, active, nullable, combobox off.
    ''' The existing dictionary is emptied rather than replaced, so anyone holding it sees the
    ''' clear; _man is left alone, which Initialize and Load rely on.
    ''' </summary>
    Public Sub Clear()
        Try
            _merkmalID = 0
            _bezeichnung = String.Empty
            _anzeigeIndex = 0
            _merkmalGruppe = 0
            _aktiv = True
            _nks = 0
            _type = obvetorEnum.olUserType.olDecimal
            _size = 0
            _comboBoxMode = abaEnum.AnalysenComboboxModes.AnalysenComboboxModeOff
            _comboBoxSource = String.Empty
            _comboBoxLimitToList = False
            _nullable = True
            _mitProbenPalette = False
            _mitProbenQuelle = False
            _istBewertungRelativ = False
            If _bezeichnungen Is Nothing Then
                _bezeichnungen = New Dictionary(Of String, String)
            Else
                _bezeichnungen.Clear()
            End If
            _dirty = False
        Catch ex As Exception
            CatchException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies through the setters where they exist, so Dirty ends up True only if some value
    ''' differed. With onlyInfos True the own MerkmalID is kept, which lets the attributes of one
    ''' characteristic be taken over into another record.
    ''' </summary>
    Public Sub CopyValues(ByVal source As abaAnalysenMerkmal, ByVal onlyInfos As Boolean)
        Dim m As abaAnalysenMerkmal
        Dim sp As String
        Try
            If source Is Nothing Then Exit Sub
            m = source
            If Not onlyInfos Then
                MerkmalID = m.MerkmalID
            End If
            Bezeichnung = m.Bezeichnung
            ' AnzeigeIndex has no setter, so it is copied here with the same compare-then-mark
            ' rule; this only changes memory and does not shift other rows as SetAnzeigeIndex
            ' does.
            If _anzeigeIndex <> m.AnzeigeIndex Then
                _anzeigeIndex = m.AnzeigeIndex
                _dirty = True
            End If
            MerkmalGruppe = m.MerkmalGruppe
            Aktiv = m.Aktiv
            ' Type is copied directly instead of through SetType, so Size and Nks are not reset
            ' and are taken from the source just below.
            If Type <> m.Type Then
                _type = m.Type
                _dirty = True
            End If
            Nks = m.Nks
            ' If the source Size exceeds the maximum of this Mandant, the setter throws and the
            ' Catch ends the copy, leaving the combobox, flag and name fields unchanged.
            Size = m.Size
            SetComboboxMode(m.ComboBoxLimitToList, m.ComboBoxMode, m.ComboBoxSource)
            Nullable = m.Nullable
            MitProbenPalette = m.MitProbenPalette
            MitProbenQuelle = m.MitProbenQuelle
            IstBewertungRelativ = m.IstBewertungRelativ
            ' The names are replaced completely; editing the dictionary does not touch _dirty, so
            ' differing names alone do not make the object dirty.
            Bezeichnungen.Clear()
            For Each sp In m.Bezeichnungen.Keys
                Bezeichnungen.Add(sp, m.Bezeichnungen(sp))
            Next
            m = Nothing
        Catch ex As Exception
            CatchException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Afterwards _man is Nothing, so the database methods need Initialize again; the Bezeichnungen
    ''' getter recreates an empty dictionary on next access.
    ''' </summary>
    Public Sub Dispose()
        Me.Clear()
        _man = Nothing
        _bezeichnungen = Nothing
    End Sub
    ''' <summary>
    ''' Each of the three values is compared on its own, and any real difference marks the object
    ''' dirty.
    ''' </summary>
    Public Sub SetComboboxMode(ByVal limitToList As Boolean, _
                                    ByVal mode As abaEnum.AnalysenComboboxModes, _
                                    ByVal source As String)
        Try
            If _comboBoxLimitToList <> limitToList Then
                _comboBoxLimitToList = limitToList
                _dirty = True
            End If
            If _comboBoxMode <> mode Then
                _comboBoxMode = mode
                _dirty = True
            End If
            If _comboBoxSource <> source Then
                _comboBoxSource = source
                _dirty = True
            End If
        Catch ex As Exception
            CatchException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Assigning the current type returns early and leaves Size, Nks and Dirty unchanged. Example:
    ''' switching from olString with Size 40 to olDecimal sets Size to 0 and keeps Nks, while
    ''' switching to olBoolean clears both and turns off relative evaluation.
    ''' </summary>
    Public Sub SetType(ByVal type As obvetorEnum.olUserType)
        If type = _type Then Exit Sub
        _type = type
        _dirty = True
        ' Size und Nks löschen / rücksetzen
        If _type <> obvetorEnum.olUserType.olString Then _size = 0
        If _type <> obvetorEnum.olUserType.olDecimal Then _nks = 0
        ' Check : Analysenart relativ
        If _istBewertungRelativ Then
            ' True = relativ
            ' False = absolut
            If (_type = obvetorEnum.olUserType.olBoolean) Or _
               (_type = obvetorEnum.olUserType.olString) Then
                _istBewertungRelativ = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' If another characteristic of the Mandant already uses newIndex, all others at that index or
    ''' higher move up by one before this one takes it. Example: A=1, B=2, C=3 and this record moved
    ''' to 2 gives B=3, C=4 and this record 2; with no conflict nothing is updated. The own row is
    ''' excluded by _merkmalID, which is 0 for an unsaved record.
    ''' </summary>
    Public Sub SetAnzeigeIndex(ByVal newIndex As Integer)
        Dim whereClause As System.Text.StringBuilder
        Dim sql As New System.Text.StringBuilder()
        Try
            Dim fehler As Boolean = False

            whereClause = New System.Text.StringBuilder()
            whereClause.AppendFormat("(Mandant = {0})", _man.Id)
            whereClause.AppendFormat(" AND (MerkmalID <> {0})", _merkmalID)
            whereClause.AppendFormat(" AND (AnzeigeIndex = {0})", ConversionHelper.ToInt32(newIndex))
            If DirectCast(_man.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists("MerkmalID", _
                                                                     "abaAnalysenMerkmale", _
                                                                     whereClause.ToString) Then
                ' UPDATE: Andere Merkmale nach unten schieben
                sql = New System.Text.StringBuilder()
                sql.AppendFormat(" UPDATE {0}", "abaAnalysenMerkmale")
                sql.Append(" SET AnzeigeIndex = AnzeigeIndex + 1")
                sql.AppendFormat(" WHERE (Mandant = {0})", _man.Id)
                sql.AppendFormat(" AND (MerkmalID <> {0})", _merkmalID)
                sql.AppendFormat(" AND (AnzeigeIndex >= {0})", ConversionHelper.ToInt32(newIndex))
                DirectCast(_man.MainDevice, GenericDevice) _
                      .GenericConnection _
                      .ExecuteNonQuery(sql.ToString)
            End If
            ' The new index is kept only in memory and does not raise Dirty; it reaches the
            ' database with the next Save.
            _anzeigeIndex = newIndex
        Catch ex As Exception
            CatchException(ex)
        End Try
    End Sub

End Class
