' Holds one analysis characteristic assigned to an article and variant, keyed by client, article
' number, variant ID and characteristic ID, and persists it to abaArtikelAnalysenMerkmale plus two
' child tables, abaArtikelAnalysenMerkmaleWdh for repetition types and
' abaArtikelAnalysenMerkmaleBew for ratings. Initialize must run first: it supplies the Mandant
' whose connection every SQL statement uses, and through Clear it creates the characteristic
' definition object. Load fills the scalar fields from the main row, then loads the definition,
' and with deep also loads both child collections. Save normalizes the target and tolerance values
' to the definition's type, inserts or updates the main row, and then brings both child tables in
' line with the in-memory collections. Each target and tolerance value is kept in three parallel
' slots (number, text, date), and the definition's Type decides which slot is read, kept and
' written.
Imports Renlarex.OfficeLine.Data
Imports System.Text
Imports belnetor.OfficeLine.Wawi.RENROZO.ChargenAnalysen
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration.BasicFunctions
Imports belnetor.OfficeLine.Integration
Imports belnetor.RENROZO.ChargenAnalysen
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Public Class abaArtikelAnalysenMerkmal
#Region "Klassen und Membervariable"

    Private Const _modulname As String = "abaArtikelAnalysenMerkmal"

    ''' <summary>
    ''' Client context set by Initialize; its Id is part of every key clause and its MainDevice
    ''' connection runs every query, so no database method works before Initialize.
    ''' </summary>
    Private _man As Mandant

    ''' <summary>
    ''' Together with _man.Id these three fields form the row key that getClause builds; Load, Save
    ''' and the child load/save methods all read the key from here.
    ''' </summary>
    Private _artikelnummer As String = String.Empty
    Private _auspraegungId As Integer
    Private _merkmalId As Integer

    ''' <summary>
    ''' Interval, counter, both modes and the display index are stored as Int16 columns; Load reads
    ''' them with GetInt16 and Save writes them as unquoted numbers.
    ''' </summary>
    Private _analyseIntervall As Int16
    Private _analyseIntervallCounter As Int16
    Private _analyseIntervallModus As AnalyseIntervallModus
    Private _pflichtwertModus As PflichtwertModus
    Private _anzeigeIndex As Int16
    Private _aktiv As Boolean

    ''' <summary>
    ''' Definition of the characteristic, reloaded whenever MerkmalID changes or Load succeeds. Its
    ''' Type drives Sollwert/ToleranzAbsolut selection, validateValues and ValueToSql, and its Size
    ''' caps text values. It is created by Clear, so on a fresh instance it is Nothing until
    ''' Initialize runs.
    ''' </summary>
    Private _abaAnalysenMerkmal As abaAnalysenMerkmal

    ''' <summary>
    ''' Each of the three values (target, lower bound, upper bound) exists as a number, text and
    ''' date variant; only the variant matching the definition's Type is meaningful, and
    ''' validateValues empties the other two before Save writes them.
    ''' </summary>
    Private _sollwertNum As System.Nullable(Of Decimal)
    Private _sollwertText As String
    Private _sollwertDate As System.Nullable(Of Date)
    Private _toleranzAbsolutMinNum As System.Nullable(Of Decimal)
    Private _toleranzAbsolutMinText As String
    Private _toleranzAbsolutMinDate As System.Nullable(Of Date)
    Private _toleranzAbsolutMaxNum As System.Nullable(Of Decimal)
    Private _toleranzAbsolutMaxText As String
    Private _toleranzAbsolutMaxDate As System.Nullable(Of Date)

    ''' <summary>
    ''' Both collections are created lazily by their properties; Clear recreates _wiederholungsTypen
    ''' if missing but leaves _bewertungen as Nothing if it was never touched.
    ''' </summary>
    Private _wiederholungsTypen As abaWiederholungsTypen
    Private _bewertungen As abaArtikelAnalysenMerkmalBewertungen
    Private _mde As Boolean
    Private _vererbbar As Boolean
    Private _mitBelegdruck As Boolean

    ''' <summary>
    ''' Change flag for this object's own scalar values only; the Dirty property adds the children's
    ''' state when it is read.
    ''' </summary>
    Private _dirty As Boolean

#End Region

#Region "Members"
    ''' <summary>
    ''' Changing the ID clears the cached definition and, for IDs above zero, reloads it
    ''' immediately, throwing an ApplicationException with the collected error summary if that load
    ''' fails; an ID of 0 or below leaves the definition cleared. The definition must already be
    ''' initialized with a client, so this needs Initialize beforehand. Assigning the current value
    ''' does nothing and does not mark the object dirty.
    ''' </summary>
    Public Property MerkmalID() As Integer
        Get
            Return _merkmalId
        End Get
        Set(ByVal value As Integer)
            Dim errors As New ApplicationStateInfo
            If Not System.Object.Equals(_merkmalId, value) Then
                _merkmalId = value
                ' Cleared first so that neither a failed load nor an ID of 0 leaves the previous
                ' characteristic's definition in place.
                _abaAnalysenMerkmal.Clear()
                If _merkmalId > 0 Then
                    If _abaAnalysenMerkmal.Load(_merkmalId, errors) = False Then
                        Throw New ApplicationException(errors.GetDescriptionSummary)
                    End If
                End If
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gives read access to the definition held in _abaAnalysenMerkmal; its Type is what Sollwert,
    ''' ToleranzAbsolutMin and ToleranzAbsolutMax switch on.
    ''' </summary>
    Public ReadOnly Property abaAnalysenMerkmal() As abaAnalysenMerkmal
        Get
            Return _abaAnalysenMerkmal
        End Get
    End Property

    ''' <summary>
    ''' Like every scalar setter here, this sets _dirty only when the value really changes; for text
    ''' values both sides go through ConversionHelper.ToString before String.Equals compares them.
    ''' </summary>
    Public Property Artikelnummer() As String
        Get
            Return _artikelnummer
        End Get
        Set(ByVal value As String)
            If String.Equals(ConversionHelper.ToString(_artikelnummer), ConversionHelper.ToString(value)) = False Then
                _artikelnummer = value
                _dirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Part of the row key; 0 is a normal value here, Load accepts it and Clear resets to it.
    ''' </summary>
    Public Property AuspraegungId() As Integer
        Get
            Return _auspraegungId
        End Get
        Set(ByVal value As Integer)
            If System.Object.Equals(value, _auspraegungId) = False Then
                _auspraegungId = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigned as-is; no range check is made here or in Save, so the value goes to the database
    ''' unchanged.
    ''' </summary>
    Public Property AnalyseIntervall() As Int16
        Get
            Return _analyseIntervall
        End Get
        Set(ByVal value As Int16)
            If System.Object.Equals(_analyseIntervall, value) = False Then
                _analyseIntervall = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and copied like the interval itself; nothing in this class increments or resets it
    ''' apart from Clear, Load and CopyValues.
    ''' </summary>
    Public Property AnalyseIntervallCounter() As Int16
        Get
            Return _analyseIntervallCounter
        End Get
        Set(ByVal value As Int16)
            If System.Object.Equals(_analyseIntervallCounter, value) = False Then
                _analyseIntervallCounter = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enum values are written as Int16 via CType in Save and assigned back from GetInt16 in Load,
    ''' so every member value of the enum has to fit into Int16.
    ''' </summary>
    Public Property AnalyseIntervallModus() As AnalyseIntervallModus
        Get
            Return _analyseIntervallModus
        End Get
        Set(ByVal value As AnalyseIntervallModus)
            If System.Object.Equals(_analyseIntervallModus, value) = False Then
                _analyseIntervallModus = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clear sets this to KeinPflichtwert; change detection as for the other enum property.
    ''' </summary>
    Public Property PflichtwertModus() As PflichtwertModus
        Get
            Return _pflichtwertModus
        End Get
        Set(ByVal value As PflichtwertModus)
            If System.Object.Equals(_pflichtwertModus, value) = False Then
                _pflichtwertModus = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Created on first access so callers can use the collection before Initialize or Load; Clear
    ''' also creates it when it is missing.
    ''' </summary>
    Public ReadOnly Property WiederholungsTypen() As abaWiederholungsTypen
        Get
            If _wiederholungsTypen Is Nothing Then
                _wiederholungsTypen = New abaWiederholungsTypen
            End If
            Return _wiederholungsTypen
        End Get
    End Property


    ''' <summary>
    ''' Created on first access; Clear only empties an existing instance and never creates one, so
    ''' this getter is where the collection usually comes into being.
    ''' </summary>
    Public ReadOnly Property Bewertungen() As abaArtikelAnalysenMerkmalBewertungen
        Get
            If _bewertungen Is Nothing Then
                _bewertungen = New abaArtikelAnalysenMerkmalBewertungen
            End If
            Return _bewertungen
        End Get
    End Property

    ''' <summary>
    ''' Reading turns the own flag on for good as soon as the repetition type collection or any
    ''' single rating reports Dirty, so the result stays True even after that child is reset, until
    ''' the setter, Load or Save clears it. Setting False clears only the own flag; if a child is
    ''' still dirty, the next read sets it back to True. Reading also creates both child collections
    ''' through their lazy properties.
    ''' </summary>
    Public Property Dirty() As Boolean
        Get
            If _dirty = False Then
                If WiederholungsTypen.Dirty = True Then
                    _dirty = True
                End If
            End If
            If _dirty = False Then
                ' Stops at the first dirty rating; only each element's Dirty is checked here, not
                ' the rating collection's own flag.
                For Each z As abaArtikelAnalysenMerkmalBewertung In Bewertungen
                    If z.Dirty Then
                        _dirty = True
                        Exit For
                    End If
                Next
            End If
            Return _dirty
        End Get
        Set(ByVal value As Boolean)
            _dirty = value
        End Set
    End Property

    ''' <summary>
    ''' CopyValues assigns this twice, which is harmless because the second assignment finds the
    ''' value unchanged and does not touch _dirty.
    ''' </summary>
    Public Property AnzeigeIndex() As Int16
        Get
            Return _anzeigeIndex
        End Get
        Set(ByVal value As Int16)
            If System.Object.Equals(_anzeigeIndex, value) = False Then
                _anzeigeIndex = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clear defaults this to True while Load turns a NULL column into False, so a new object and a
    ''' loaded NULL row differ here.
    ''' </summary>
    Public Property Aktiv() As Boolean
        Get
            Return _aktiv
        End Get
        Set(ByVal value As Boolean)
            If System.Object.Equals(_aktiv, value) = False Then
                _aktiv = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable so an unset target value is saved as SQL NULL; Object.Equals treats two Nothing
    ''' values as equal, so clearing an already empty slot does not mark the object dirty.
    ''' </summary>
    Public Property SollwertNum() As System.Nullable(Of Decimal)
        Get
            Return _sollwertNum
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If System.Object.Equals(_sollwertNum, value) = False Then
                _sollwertNum = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Compared the same way as Artikelnummer; the Try block only rethrows, so any exception
    ''' reaches the caller unchanged.
    ''' </summary>
    Public Property SollwertText() As String
        Get
            Return _sollwertText
        End Get
        Set(ByVal value As String)
            Try
                If String.Equals(ConversionHelper.ToString(_sollwertText), ConversionHelper.ToString(value)) = False Then
                    _sollwertText = value
                    _dirty = True
                End If
            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Date slot of the target value, used only when the definition's Type is Datum; validateValues
    ''' sets it to Nothing for every other listed type.
    ''' </summary>
    Public Property SollwertDate() As Date?
        Get
            Return _sollwertDate
        End Get
        Set(ByVal value As Date?)
            If System.Object.Equals(_sollwertDate, value) = False Then
                _sollwertDate = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lower bound in the numeric slot; it is kept independently of the target and the upper bound,
    ''' and nothing in this class compares the three with each other.
    ''' </summary>
    Public Property ToleranzAbsolutMinNum() As System.Nullable(Of Decimal)
        Get
            Return _toleranzAbsolutMinNum
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If System.Object.Equals(_toleranzAbsolutMinNum, value) = False Then
                _toleranzAbsolutMinNum = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text slot of the lower bound; Save truncates it to the definition's Size through ValueToSql
    ''' when the characteristic is of type Text.
    ''' </summary>
    Public Property ToleranzAbsolutMinText() As String
        Get
            Return _toleranzAbsolutMinText
        End Get
        Set(ByVal value As String)
            If String.Equals(ConversionHelper.ToString(_toleranzAbsolutMinText), ConversionHelper.ToString(value)) = False Then
                _toleranzAbsolutMinText = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date slot of the lower bound; kept only for Datum characteristics by validateValues.
    ''' </summary>
    Public Property ToleranzAbsolutMinDate() As Date?
        Get
            Return _toleranzAbsolutMinDate
        End Get
        Set(ByVal value As Date?)
            If System.Object.Equals(_toleranzAbsolutMinDate, value) = False Then
                _toleranzAbsolutMinDate = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Upper bound in the numeric slot; for integer types validateValues rounds it before Save.
    ''' </summary>
    Public Property ToleranzAbsolutMaxNum() As System.Nullable(Of Decimal)
        Get
            Return _toleranzAbsolutMaxNum
        End Get
        Set(ByVal value As System.Nullable(Of Decimal))
            If System.Object.Equals(_toleranzAbsolutMaxNum, value) = False Then
                _toleranzAbsolutMaxNum = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text slot of the upper bound, compared and truncated like the lower bound's text slot.
    ''' </summary>
    Public Property ToleranzAbsolutMaxText() As String
        Get
            Return _toleranzAbsolutMaxText
        End Get
        Set(ByVal value As String)
            If String.Equals(ConversionHelper.ToString(_toleranzAbsolutMaxText), ConversionHelper.ToString(value)) = False Then
                _toleranzAbsolutMaxText = value
                _dirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Date slot of the upper bound; kept only for Datum characteristics by validateValues.
    ''' </summary>
    Public Property ToleranzAbsolutMaxDate() As Date?
        Get
            Return _toleranzAbsolutMaxDate
        End Get
        Set(ByVal value As Date?)
            If System.Object.Equals(_toleranzAbsolutMaxDate, value) = False Then
                _toleranzAbsolutMaxDate = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the slot matching the definition's Type: text for Text, date for Datum, and the
    ''' numeric slot for every other type, including JaNein and both integer types. The definition
    ''' must be loaded first through MerkmalID or Load for the choice to reflect the characteristic.
    ''' Example: a Datum characteristic with SollwertDate set returns that Date? even when
    ''' SollwertNum also holds a value.
    ''' </summary>
    Public ReadOnly Property Sollwert() As Object
        Get
            Select Case _abaAnalysenMerkmal.Type
                Case olUserType.Text
                    Return SollwertText
                Case olUserType.Datum
                    Return SollwertDate
                Case Else
                    Return SollwertNum
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same slot choice as Sollwert, applied to the lower bound.
    ''' </summary>
    Public ReadOnly Property ToleranzAbsolutMin() As Object
        Get
            Select Case _abaAnalysenMerkmal.Type
                Case olUserType.Text
                    Return ToleranzAbsolutMinText
                Case olUserType.Datum
                    Return ToleranzAbsolutMinDate
                Case Else
                    Return ToleranzAbsolutMinNum
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same slot choice as Sollwert, applied to the upper bound.
    ''' </summary>
    Public ReadOnly Property ToleranzAbsolutMax() As Object
        Get
            Select Case _abaAnalysenMerkmal.Type
                Case olUserType.Text
                    Return ToleranzAbsolutMaxText
                Case olUserType.Datum
                    Return ToleranzAbsolutMaxDate
                Case Else
                    Return ToleranzAbsolutMaxNum
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Xor of two Booleans is True only when they differ, so _dirty is set just on a real change;
    ''' the field is assigned in either case, which has no effect when the value is equal.
    ''' </summary>
    Public Property Mde() As Boolean
        Get
            Return _mde
        End Get
        Set(ByVal value As Boolean)
            If _mde Xor value Then
                _dirty = True
            End If
            _mde = value
        End Set
    End Property
    ''' <summary>
    ''' Same change detection as Mde; Load turns a NULL column into False.
    ''' </summary>
    Public Property Vererbbar() As Boolean
        Get
            Return _vererbbar
        End Get
        Set(ByVal value As Boolean)
            If _vererbbar Xor value Then
                _dirty = True
            End If
            _vererbbar = value
        End Set
    End Property

    ''' <summary>
    ''' Same change detection as Mde; Save writes it as -1 or 0 like the other flags.
    ''' </summary>
    Public Property MitBelegdruck() As Boolean
        Get
            Return _mitBelegdruck
        End Get
        Set(ByVal value As Boolean)
            If _mitBelegdruck Xor value Then
                _dirty = True
            End If
            _mitBelegdruck = value
        End Set
    End Property

#End Region


#Region "Methoden"

    ''' <summary>
    ''' Must be the first call: Clear resets all values and, on a fresh instance, creates the
    ''' definition object that is then initialized with the client context. A Nothing client throws
    ''' ArgumentNullException before any state changes. Calling it again on a used instance discards
    ''' all loaded values; when it returns normally the result is True.
    ''' </summary>
    Public Function Initialize(ByVal man As Mandant) As Boolean
        Try
            If man Is Nothing Then
                Throw New ArgumentNullException("man")
            End If

            Dim result As Boolean = False
            ' Clear has to come before the definition's Initialize because _abaAnalysenMerkmal is
            ' only created inside Clear.
            Me.Clear()

            _man = man
            _abaAnalysenMerkmal.Initialize(_man)

            Return result = False
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the key passed in rather than the instance's own key fields; only _man.Id comes
    ''' from the instance. Ratings go first, then repetition types, then the main row, and each step
    ''' runs only if the previous one succeeded, so a failure leaves the later tables untouched and
    ''' adds error 5202 naming the affected table. Returns True only when all three statements ran
    ''' without an exception; the in-memory state is not changed.
    ''' </summary>
    Public Function Delete(ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal merkmalID As Integer, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Dim clause As StringBuilder = New StringBuilder
        Dim sql As StringBuilder = New StringBuilder
        Try
            If errors Is Nothing Then errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            Dim err As Boolean = False

            If err = False Then
                'Bewertungen löschen
                clause = New StringBuilder
                ' Same four-part key that getClause builds, but taken from the parameters; the
                ' article number is quoted by SqlStrings.ToSqlString and the IDs go in as plain
                ' numbers.
                clause.AppendFormat("(Mandant = {0}) AND (Artikelnummer = {1}) AND (AuspraegungID = {2}) AND (MerkmalID = {3})", _man.Id, SqlStrings.ToSqlString(artikelnummer), auspraegungId, merkmalID)
                sql = New StringBuilder
                sql.AppendFormat("DELETE FROM {0}", "abaArtikelAnalysenMerkmaleBew")
                sql.AppendFormat(" WHERE {0}", clause.ToString)
                Try
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                Catch ex As Exception
                    err = True
                    errors.AppendErrorWithSource(5202, String.Format(My.Resources.NLS_DeleteFailed, "Artikel-Analysen-Bewertungen", ex.Message), "abaArtikelAnalysenMerkmal::Delete")
                End Try
            End If

            If err = False Then
                'Wiederholungen löschen
                clause = New StringBuilder
                clause.AppendFormat("(Mandant = {0}) AND (Artikelnummer = {1}) AND (AuspraegungID = {2}) AND (MerkmalID = {3})", _man.Id, SqlStrings.ToSqlString(artikelnummer), auspraegungId, merkmalID)
                sql = New StringBuilder
                sql.AppendFormat("DELETE FROM {0}", "abaArtikelAnalysenMerkmaleWdh")
                sql.AppendFormat(" WHERE {0}", clause.ToString)
                Try
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                Catch ex As Exception
                    err = True
                    errors.AppendErrorWithSource(5202, String.Format(My.Resources.NLS_DeleteFailed, "Artikel-Analysen-Wiederholungen", ex.Message), "abaArtikelAnalysenMerkmal::Delete")
                End Try
            End If

            If err = False Then
                'Analysenmerkmal löschen
                clause = New StringBuilder
                ' Runs only after both child tables were cleared for this key.
                clause.AppendFormat("(Mandant = {0})", _man.Id)
                clause.AppendFormat(" AND (Artikelnummer = {0})", SqlStrings.ToSqlString(artikelnummer))
                clause.AppendFormat(" AND (AuspraegungID = {0})", auspraegungId)
                clause.AppendFormat(" AND (MerkmalID = {0})", merkmalID)
                sql = New StringBuilder
                sql.AppendFormat("DELETE FROM {0}", "abaArtikelAnalysenMerkmale")
                sql.AppendFormat(" WHERE {0}", clause.ToString)
                Try
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                Catch ex As Exception
                    err = True
                    errors.AppendErrorWithSource(5202, String.Format(My.Resources.NLS_DeleteFailed, "Artikel-Analysenmerkmal", ex.Message), "abaArtikelAnalysenMerkmal::Delete")
                End Try
            End If

            Return err = False
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Needs Initialize beforehand, a non-empty artikelnummer and a merkmalID above zero, otherwise
    ''' ArgumentException; auspraegungID may be any value, including 0. With deep False the object
    ''' is not cleared, so child collections from an earlier load remain; with deep True everything
    ''' is reset and both child collections are reloaded. A missing row or a child load returning
    ''' False gives False with error 5201, while a failing definition load throws.
    ''' </summary>
    Public Function Load(ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal merkmalID As Integer, ByVal deep As Boolean, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Dim clause As StringBuilder = New StringBuilder
        Dim sql As StringBuilder = New StringBuilder
        Dim rs As IGenericRecordset = Nothing

        Try
            If String.IsNullOrEmpty(artikelnummer) Then
                Throw New ArgumentException("Artikelnummer")
            End If
            If Not (merkmalID > 0) Then
                Throw New ArgumentException("MerkmalID")
            End If

            Dim err As Boolean = False

            If errors Is Nothing Then
                errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            End If

            ' Clearing must happen before the key is assigned below, since Clear resets the key
            ' fields to empty and zero.
            If deep Then
                Me.Clear()
            Else
            End If

            ' Assigned before the query because getClause builds the WHERE clause from these
            ' fields, not from the parameters.
            _artikelnummer = artikelnummer
            _auspraegungId = auspraegungID
            _merkmalId = merkmalID

            clause = New StringBuilder
            clause = Me.getClause
            sql.AppendFormat("SELECT * FROM {0}", "abaArtikelAnalysenMerkmale")
            sql.AppendFormat(" WHERE {0}", clause.ToString)
            rs = _man.MainDevice.GenericConnection.OpenRecordset(sql.ToString)

            ' Only the first matching row is read.
            If rs.BOF = False And rs.EOF = False Then
                Me._analyseIntervall = rs.GetInt16("AnalyseIntervall")
                Me._analyseIntervallCounter = rs.GetInt16("AnalyseIntervallCounter")
                ' The Int16 column values are assigned straight to the enum fields by implicit
                ' conversion.
                Me._analyseIntervallModus = rs.GetInt16("AnalyseIntervallModus")
                Me._pflichtwertModus = rs.GetInt16("PflichtwertModus")
                Me._anzeigeIndex = rs.GetInt16("AnzeigeIndex")
                ' NULL becomes False here, unlike Clear's default of True for _aktiv.
                If rs.IsDBNull("Aktiv") Then
                    Me._aktiv = False
                Else
                    Me._aktiv = ConversionHelper.ToBoolean(rs("Aktiv"))
                End If
                ' A NULL value slot becomes Nothing; for the text slots this means Nothing rather
                ' than the empty string that Clear sets.
                If rs.IsDBNull("SollwertNum") Then
                    Me._sollwertNum = Nothing
                Else
                    Me._sollwertNum = CDec(rs.GetValue("SollwertNum"))
                End If
                If rs.IsDBNull("SollwertText") Then
                    Me._sollwertText = Nothing
                Else
                    Me._sollwertText = rs.GetString("SollwertText")
                End If
                If rs.IsDBNull("SollwertDate") Then
                    Me._sollwertDate = Nothing
                Else
                    Me._sollwertDate = rs.GetDateTime("SollwertDate")
                End If
                If rs.IsDBNull("ToleranzAbsolutMinNum") Then
                    Me._toleranzAbsolutMinNum = Nothing
                Else
                    Me._toleranzAbsolutMinNum = CDec(rs.GetValue("ToleranzAbsolutMinNum"))
                End If
                If rs.IsDBNull("ToleranzAbsolutMinText") Then
                    Me._toleranzAbsolutMinText = Nothing
                Else
                    Me._toleranzAbsolutMinText = rs.GetString("ToleranzAbsolutMinText")
                End If
                If rs.IsDBNull("ToleranzAbsolutMinDate") Then
                    Me._toleranzAbsolutMinDate = Nothing
                Else
                    Me._toleranzAbsolutMinDate = rs.GetDateTime("ToleranzAbsolutMinDate")
                End If
                If rs.IsDBNull("ToleranzAbsolutMaxNum") Then
                    Me._toleranzAbsolutMaxNum = Nothing
                Else
                    Me._toleranzAbsolutMaxNum = CDec(rs.GetValue("ToleranzAbsolutMaxNum"))
                End If
                If rs.IsDBNull("ToleranzAbsolutMaxText") Then
                    Me._toleranzAbsolutMaxText = Nothing
                Else
                    Me._toleranzAbsolutMaxText = rs.GetString("ToleranzAbsolutMaxText")
                End If
                If rs.IsDBNull("ToleranzAbsolutMaxDate") Then
                    Me._toleranzAbsolutMaxDate = Nothing
                Else
                    Me._toleranzAbsolutMaxDate = rs.GetDateTime("ToleranzAbsolutMaxDate")
                End If
                If rs.IsDBNull("Vererbbar") Then
                    Me._vererbbar = False
                Else
                    Me._vererbbar = ConversionHelper.ToBoolean(rs("Vererbbar"))
                End If
                If rs.IsDBNull("MDE") Then
                    Me._mde = False
                Else
                    Me._mde = ConversionHelper.ToBoolean(rs("MDE"))
                End If
                If rs.IsDBNull("MitBelegdruck") Then
                    Me._mitBelegdruck = False
                Else
                    Me._mitBelegdruck = ConversionHelper.ToBoolean(rs("MitBelegdruck"))
                End If
            Else
                ' No row for the key: err skips the definition and child loads below, the key
                ' fields already hold the new key, and the value fields keep what they had
                ' (cleared values when deep is True).
                err = True
            End If
            ' Disposed here and set to Nothing so the Finally block does not dispose it a second
            ' time.
            Bfct.DisposeRecordset(rs)
            rs = Nothing

            If err = False Then
                If _merkmalId > 0 Then
                    ' Loaded directly rather than through the MerkmalID setter, which would also
                    ' set _dirty; a failure here throws instead of returning False.
                    If _abaAnalysenMerkmal.Load(_merkmalId, errors) = False Then
                        err = True
                        Throw New ApplicationException(errors.GetDescriptionSummary)
                    End If
                End If
            End If

            ' Repetition types are loaded before ratings; either returning False sets err and
            ' skips the rest.
            If deep And err = False Then
                If Me.loadWiederholungsTypen() = False Then
                    err = True
                End If
            End If

            If deep And err = False Then
                If Me.loadBewertungen() = False Then
                    err = True
                End If
            End If

            If err = True Then
                ' Error 5201 with the load-failed message is added for every failure path that did
                ' not throw.
                errors.AppendErrorWithSource(5201, String.Format(My.Resources.NLS_LoadFailed, "Artikel-Analysenmerkmal", ""), "abaArtikelAnalysenMerkmal::Load")
            End If
            ' Reset even when err is True, so a failed load leaves an object that reports no own
            ' changes.
            _dirty = False

            Return err = False
        Catch
            Throw
        Finally
            If Not rs Is Nothing Then Bfct.DisposeRecordset(rs)
        End Try
    End Function

    ''' <summary>
    ''' Requires Initialize and a key set through Load or the key properties. validateValues
    ''' normalizes the value slots first; then the main row is updated if a row with this key exists
    ''' and inserted otherwise, and the update leaves the four key columns untouched. Afterwards
    ''' repetition types and ratings are brought in line with their tables. SQL and child save
    ''' exceptions propagate; the result is False only when a child save returns False, and _dirty
    ''' is cleared either way.
    ''' </summary>
    Public Function Save(ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) As Boolean
        Dim clause As StringBuilder
        Dim sql As StringBuilder = New StringBuilder
        Dim fields As StringBuilder = New StringBuilder
        Dim values As StringBuilder = New StringBuilder

        Try
            Dim err As Boolean = False

            If errors Is Nothing Then
                errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            End If

            ' Changes the fields in place: values in slots not matching the definition's Type are
            ' dropped before writing, so they are also gone from the object after Save.
            validateValues()
            clause = Me.getClause
            ' RowExists with the key clause decides between UPDATE and INSERT.
            If _man.MainDevice.GenericConnection.Lookup.RowExists("MerkmalID", "abaArtikelAnalysenMerkmale", clause.ToString) Then
                'Update
                sql = New StringBuilder
                sql.AppendFormat(" UPDATE {0}", "abaArtikelAnalysenMerkmale")
                sql.AppendFormat(" SET AnalyseIntervall = {0}", _analyseIntervall)
                sql.AppendFormat(", AnalyseIntervallCounter = {0}", _analyseIntervallCounter)
                sql.AppendFormat(", AnalyseIntervallModus = {0}", CType(_analyseIntervallModus, Int16))
                sql.AppendFormat(", PflichtwertModus = {0}", CType(_pflichtwertModus, Int16))
                sql.AppendFormat(", AnzeigeIndex = {0}", _anzeigeIndex)
                ' Booleans are written as -1 for True and 0 for False, here and for Vererbbar, MDE
                ' and MitBelegdruck.
                sql.AppendFormat(", Aktiv = {0}", IIf(_aktiv = True, -1, 0))
                ' ValueToSql renders each slot as a SQL literal or NULL according to the
                ' definition's Type; for a Text characteristic it also cuts strings to the
                ' definition's Size.
                sql.AppendFormat(", SollwertNum = {0}", ValueToSql(_sollwertNum, sqlServerTypes.Numeric))
                sql.AppendFormat(", SollwertText = {0}", ValueToSql(_sollwertText, sqlServerTypes.Text))
                sql.AppendFormat(", SollwertDate = {0}", ValueToSql(_sollwertDate, sqlServerTypes.DateTime))
                sql.AppendFormat(", ToleranzAbsolutMinNum = {0}", ValueToSql(_toleranzAbsolutMinNum, sqlServerTypes.Numeric))
                sql.AppendFormat(", ToleranzAbsolutMinText = {0}", ValueToSql(_toleranzAbsolutMinText, sqlServerTypes.Text))
                sql.AppendFormat(", ToleranzAbsolutMinDate = {0}", ValueToSql(_toleranzAbsolutMinDate, sqlServerTypes.DateTime))
                sql.AppendFormat(", ToleranzAbsolutMaxNum = {0}", ValueToSql(_toleranzAbsolutMaxNum, sqlServerTypes.Numeric))
                sql.AppendFormat(", ToleranzAbsolutMaxText = {0}", ValueToSql(_toleranzAbsolutMaxText, sqlServerTypes.Text))
                sql.AppendFormat(", ToleranzAbsolutMaxDate = {0}", ValueToSql(_toleranzAbsolutMaxDate, sqlServerTypes.DateTime))
                sql.AppendFormat(", Vererbbar = {0}", IIf(_vererbbar = True, -1, 0))
                sql.AppendFormat(", MDE = {0}", IIf(_mde = True, -1, 0))
                sql.AppendFormat(", MitBelegdruck = {0}", IIf(_mitBelegdruck = True, -1, 0))
                sql.AppendFormat(" WHERE {0}", clause.ToString)
                ' The WHERE clause is the same key clause used for the RowExists check, so exactly
                ' the checked row is updated.
                _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            Else
                'Insert
                fields = New StringBuilder
                ' Column list and value list must stay in the same order: 22 columns, each matched
                ' by the value appended at the same position below.
                fields.Append("Mandant")
                fields.Append(", Artikelnummer")
                fields.Append(", AuspraegungID")
                fields.Append(", MerkmalID")
                fields.Append(", AnalyseIntervall")
                fields.Append(", AnalyseIntervallCounter")
                fields.Append(", AnalyseIntervallModus")
                fields.Append(", PflichtwertModus")
                fields.Append(", AnzeigeIndex")
                fields.Append(", Aktiv")
                fields.Append(", SollwertNum")
                fields.Append(", SollwertText")
                fields.Append(", SollwertDate")
                fields.Append(", ToleranzAbsolutMinNum")
                fields.Append(", ToleranzAbsolutMinText")
                fields.Append(", ToleranzAbsolutMinDate")
                fields.Append(", ToleranzAbsolutMaxNum")
                fields.Append(", ToleranzAbsolutMaxText")
                fields.Append(", ToleranzAbsolutMaxDate")
                fields.Append(", Vererbbar")
                fields.Append(", MDE")
                fields.Append(", MitBelegdruck")
                values = New StringBuilder
                ' The client Id comes first, matching Mandant as the first column above.
                values.Append(CStr(_man.Id))
                values.AppendFormat(", {0}", SqlStrings.ToSqlString(_artikelnummer))
                values.AppendFormat(", {0}", _auspraegungId)
                values.AppendFormat(", {0}", _merkmalId)
                values.AppendFormat(", {0}", _analyseIntervall)
                values.AppendFormat(", {0}", _analyseIntervallCounter)
                values.AppendFormat(", {0}", CType(_analyseIntervallModus, Int16))
                values.AppendFormat(", {0}", CType(_pflichtwertModus, Int16))
                values.AppendFormat(", {0}", _anzeigeIndex)
                values.AppendFormat(", {0}", IIf(_aktiv = True, -1, 0))
                values.AppendFormat(", {0}", ValueToSql(_sollwertNum, sqlServerTypes.Numeric))
                values.AppendFormat(", {0}", ValueToSql(_sollwertText, sqlServerTypes.Text))
                values.AppendFormat(", {0}", ValueToSql(_sollwertDate, sqlServerTypes.DateTime))
                values.AppendFormat(", {0}", ValueToSql(_toleranzAbsolutMinNum, sqlServerTypes.Numeric))
                values.AppendFormat(", {0}", ValueToSql(_toleranzAbsolutMinText, sqlServerTypes.Text))
                values.AppendFormat(", {0}", ValueToSql(_toleranzAbsolutMinDate, sqlServerTypes.DateTime))
                values.AppendFormat(", {0}", ValueToSql(_toleranzAbsolutMaxNum, sqlServerTypes.Numeric))
                values.AppendFormat(", {0}", ValueToSql(_toleranzAbsolutMaxText, sqlServerTypes.Text))
                values.AppendFormat(", {0}", ValueToSql(_toleranzAbsolutMaxDate, sqlServerTypes.DateTime))
                values.AppendFormat(", {0}", IIf(_vererbbar = True, -1, 0))
                values.AppendFormat(", {0}", IIf(_mde = True, -1, 0))
                values.AppendFormat(", {0}", IIf(_mitBelegdruck = True, -1, 0))
                sql = New StringBuilder
                ' Table name, columns and values are combined into a single INSERT statement run
                ' on the client's connection.
                sql.AppendFormat("INSERT INTO {0} ({1}) VALUES ({2})", "abaArtikelAnalysenMerkmale", fields.ToString, values.ToString)
                _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            End If

            If err = False Then
                ' Child rows are handled only after the main row was written, using the same key
                ' clause.
                err = Not Me.saveWiederholungsTypen()
            End If

            If err = False Then
                err = Not Me.saveBewertungen()
            End If

            If err = True Then
                ' Uses the same error code 5201 as a failed Load, with the save-failed message.
                errors.AppendErrorWithSource(5201, String.Format(My.Resources.saveFailed, "Artikel-Analysenmerkmal", ""), "abaArtikelAnalysenMerkmal::Load")
            End If
            ' Cleared whether or not a child save failed.
            _dirty = False

            Return err = False
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Resets to the state of a new characteristic: empty key, Aktiv True, interval mode Anzahl, no
    ''' mandatory value, empty strings in the text slots and Nothing in the number and date slots.
    ''' The definition and the repetition collection are emptied or created; the rating collection
    ''' is only emptied if it exists. Ends with _dirty False.
    ''' </summary>
    Public Sub Clear()
        Try
            _artikelnummer = String.Empty
            _auspraegungId = 0
            _merkmalId = 0
            ' The definition is reused when present, otherwise created here; this is what gives a
            ' fresh instance its definition object.
            If Not _abaAnalysenMerkmal Is Nothing Then
                _abaAnalysenMerkmal.Clear()
            Else
                _abaAnalysenMerkmal = New abaAnalysenMerkmal
            End If
            If Not _wiederholungsTypen Is Nothing Then
                _wiederholungsTypen.Clear()
            Else
                _wiederholungsTypen = New abaWiederholungsTypen
            End If
            If Not _bewertungen Is Nothing Then
                _bewertungen.Clear()
            End If
            _analyseIntervall = 0
            _analyseIntervallCounter = 0
            _analyseIntervallModus = AnalyseIntervallModus.Anzahl
            _pflichtwertModus = PflichtwertModus.KeinPflichtwert
            _anzeigeIndex = 0
            ' Active by default for a new characteristic.
            _aktiv = True
            _sollwertNum = Nothing
            _sollwertText = String.Empty
            _sollwertDate = Nothing
            _toleranzAbsolutMinNum = Nothing
            _toleranzAbsolutMinText = String.Empty
            _toleranzAbsolutMinDate = Nothing
            _toleranzAbsolutMaxNum = Nothing
            _toleranzAbsolutMaxText = String.Empty
            _toleranzAbsolutMaxDate = Nothing
            _mde = False
            _vererbbar = False
            _mitBelegdruck = False
            _dirty = False

        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Copies all values from source through the public setters, so _dirty is set only where a
    ''' value differs. With onlyInfos True the key (article, variant, characteristic) and the
    ''' definition stay this object's own, and copied values are later normalized against this
    ''' object's Type. Ratings are always replaced: existing ones are dropped and each source rating
    ''' is copied into a new object. A Nothing source is ignored.
    ''' </summary>
    Public Sub CopyValues(ByVal source As abaArtikelAnalysenMerkmal, ByVal onlyInfos As Boolean)
        Try
            If source Is Nothing Then Return
            With source
                If Not onlyInfos Then
                    Me.Artikelnummer = .Artikelnummer
                    Me.AuspraegungId = .AuspraegungId
                    ' Through the setter this reloads the definition for the new ID, which can
                    ' throw if that load fails, and the Type used by Sollwert and ValueToSql then
                    ' follows the source.
                    Me.MerkmalID = .MerkmalID
                End If

                Me.AnzeigeIndex = .AnzeigeIndex
                Me.Aktiv = .Aktiv
                'Sollwerte
                Me.SollwertNum = .SollwertNum
                Me.SollwertText = .SollwertText
                Me.SollwertDate = .SollwertDate
                Me.ToleranzAbsolutMinNum = .ToleranzAbsolutMinNum
                Me.ToleranzAbsolutMinText = .ToleranzAbsolutMinText
                Me.ToleranzAbsolutMinDate = .ToleranzAbsolutMinDate
                Me.ToleranzAbsolutMaxNum = .ToleranzAbsolutMaxNum
                Me.ToleranzAbsolutMaxText = .ToleranzAbsolutMaxText
                Me.ToleranzAbsolutMaxDate = .ToleranzAbsolutMaxDate
                Me.AnalyseIntervall = .AnalyseIntervall
                Me.AnalyseIntervallCounter = .AnalyseIntervallCounter
                Me.AnalyseIntervallModus = .AnalyseIntervallModus
                Me.PflichtwertModus = .PflichtwertModus
                Me.AnzeigeIndex = .AnzeigeIndex

                'Wiederholungen
                Me.WiederholungsTypen.CopyValues(.WiederholungsTypen)

                ' Flags are copied after the repetition types; their setters mark dirty only on a
                ' real change.
                Me.Mde = .Mde
                Me.Vererbbar = .Vererbbar
                Me.MitBelegdruck = .MitBelegdruck

                ' Dropping the existing ratings counts as a change only if there were any; with an
                ' empty source collection Bewertungen then stays empty.
                If Not _bewertungen Is Nothing Then
                    If _bewertungen.Count > 0 Then _dirty = True
                    _bewertungen.Clear()
                End If
                If .Bewertungen.Count > 0 Then
                    Dim z As abaArtikelAnalysenMerkmalBewertung
                    Dim zn As abaArtikelAnalysenMerkmalBewertung
                    For Each z In .Bewertungen
                        zn = New abaArtikelAnalysenMerkmalBewertung
                        ' Each copy is bound to this object and this client, not to the source's,
                        ' before its values are copied with the same onlyInfos setting.
                        zn.Initialize(_man, Me)
                        zn.CopyValues(z, onlyInfos)
                        Me.Bewertungen.Add(zn)
                    Next
                    ' Any copied rating marks the whole object dirty, regardless of whether the
                    ' values differ from the ratings that were dropped.
                    _dirty = True
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Clears all values and then drops the client and the definition; afterwards members that use
    ''' the definition or the client fail until Initialize runs again, which recreates the
    ''' definition through Clear.
    ''' </summary>
    Public Sub Dispose()
        Me.Clear()
        _man = Nothing
        _abaAnalysenMerkmal = Nothing
    End Sub

#End Region

#Region "private Methoden für Load/Save/Delete"

    'Clause erstellen für Load/Save/Delete
    Private Function getClause() As StringBuilder

        ' Builds the four-part key from the current fields and returns a new builder each call, so
        ' callers may append further conditions, as the repetition and rating save methods do.
        ' Example: client 1, variant 0 and characteristic 7 give (Mandant = 1) AND (Artikelnummer
        ' = quoted article number) AND (AuspraegungID = 0) AND (MerkmalID = 7).
        Dim clause As StringBuilder = New StringBuilder
        clause.AppendFormat("(Mandant = {0}) AND (Artikelnummer = {1}) AND (AuspraegungID = {2}) AND (MerkmalID = {3})", _man.Id, SqlStrings.ToSqlString(_artikelnummer), _auspraegungId, _merkmalId)

        Return clause
    End Function


    ''' <summary>
    ''' Rebuilds the rating collection from the table: it reads all rating IDs for the key in
    ''' ascending order and loads each into its own object, with this instance as parent. A rating
    ''' that fails to load aborts with an OfficeLineException, leaving the collection partly filled.
    ''' With no characteristic ID (0 or below) nothing is touched and True is returned. The
    ''' collection's Dirty flag is reset at the end because freshly loaded ratings are no changes.
    ''' </summary>
    Private Function loadBewertungen() As Boolean
        Dim clause As StringBuilder
        Dim sql As StringBuilder = New StringBuilder
        Dim rs As IGenericRecordset = Nothing
        Dim err As Boolean = False
        Dim errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Try
            '---[BasicLoad für untergeordnete Objekte]------------------------------------------------------
            If Not _merkmalId > 0 Then
                Return True
            End If

            ' Clearing through the property also creates _bewertungen if needed, which the loop
            ' below then adds to through the field.
            Me.Bewertungen.Clear()

            '---[Set Clause string]------------------------------------------------------
            clause = Me.getClause
            '---[Set sql Select query]--------------------------------------------------
            sql = New StringBuilder
            sql.AppendFormat("SELECT ID FROM {0}", "abaArtikelAnalysenMerkmaleBew")
            sql.AppendFormat(" WHERE {0}", clause.ToString)
            sql.Append(" ORDER BY ID")
            '---[Execute query and Get Recordset]----------------------------------------
            rs = _man.MainDevice.GenericConnection.OpenRecordset(sql.ToString)

            ' The loop ends once the cursor passes the last row; an empty result skips it
            ' entirely.
            While rs.BOF = False And rs.EOF = False
                Dim z As abaArtikelAnalysenMerkmalBewertung = New abaArtikelAnalysenMerkmalBewertung
                z.Initialize(_man, Me)
                ' Each rating loads its own data by ID; errors is a local collector whose summary
                ' becomes the exception text.
                If z.Load(rs.GetInt32("ID"), errors) Then
                    _bewertungen.Add(z)
                Else
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(errors.GetDescriptionSummary)
                End If
                rs.MoveNext()
            End While
            Bfct.DisposeRecordset(rs)
            rs = Nothing
            ' Set after the loop since adding ratings may mark the collection as changed.
            Me.Bewertungen.Dirty = False

            Return err = False
        Catch
            Throw
        Finally
            If Not rs Is Nothing Then Bfct.DisposeRecordset(rs)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the repetition types with the WiederholungsTyp strings stored for the key, sorted
    ''' by type; each added entry and the collection are marked not dirty so a load does not count
    ''' as a change. Returns True without touching anything when no characteristic ID is set.
    ''' </summary>
    Private Function loadWiederholungsTypen() As Boolean
        Dim clause As StringBuilder
        Dim sql As StringBuilder = New StringBuilder

        Try
            If Not _merkmalId > 0 Then
                Return True
            End If

            '---[BasicLoad für untergeordnete Objekte]------------------------------------------------------

            Dim rs As IGenericRecordset
            Dim err As Boolean = False

            ' Called through the property so _wiederholungsTypen exists before the loop uses the
            ' field directly.
            Me.WiederholungsTypen.Clear()

            clause = Me.getClause
            sql = New StringBuilder
            sql.AppendFormat("SELECT WiederholungsTyp FROM {0}", "abaArtikelAnalysenMerkmaleWdh")
            sql.AppendFormat(" WHERE {0}", clause.ToString)
            sql.Append(" ORDER BY WiederholungsTyp")
            rs = _man.MainDevice.GenericConnection.OpenRecordset(sql.ToString)

            Do While Not (rs.BOF Or rs.EOF)
                _wiederholungsTypen.Add(rs.GetString("WiederholungsTyp"))
                ' Looked up again by the same string to reset the Dirty flag of the entry just
                ' added.
                _wiederholungsTypen(rs.GetString("WiederholungsTyp")).Dirty = False
                rs.MoveNext()
            Loop
            Bfct.DisposeRecordset(rs)

            ' Reset after all entries are in, so the collection as a whole also reports no change
            ' after loading.
            _wiederholungsTypen.Dirty = False

            Return err = False
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Brings the ratings table in line with the collection in two steps: every stored rating ID
    ''' for the key that no longer occurs in the collection is deleted in one statement, then Save
    ''' is called on every rating in the collection and the rating is marked clean. Example: stored
    ''' IDs 3, 5 and 8 with a collection holding 5 and 8 gives DELETE ... AND (ID IN (3)). A failing
    ''' rating save throws an OfficeLineException, leaving earlier ratings saved and later ones
    ''' unsaved.
    ''' </summary>
    Private Function saveBewertungen() As Boolean
        Dim clause As StringBuilder
        Dim sql As StringBuilder = New StringBuilder
        Dim fields As StringBuilder = New StringBuilder
        Dim values As StringBuilder = New StringBuilder

        Dim z As abaArtikelAnalysenMerkmalBewertung
        Dim err As Boolean = False
        Dim rs As IGenericRecordset = Nothing
        Dim bewIDs As List(Of Integer)
        Dim errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Try
            '---[Set Clause string]------------------------------------------------------
            bewIDs = New List(Of Integer)
            clause = Me.getClause
            '---[Set sql Select query]--------------------------------------------------
            sql = New StringBuilder
            sql.AppendFormat("SELECT ID FROM {0}", "abaArtikelAnalysenMerkmaleBew")
            sql.AppendFormat(" WHERE {0}", clause.ToString)
            sql.Append(" ORDER BY ID")
            '---[Execute query and Get Recordset]----------------------------------------
            rs = _man.MainDevice.GenericConnection.OpenRecordset(sql.ToString)

            Do While Not (rs.BOF Or rs.EOF)
                ' ContainsID matches by rating ID, so only ratings removed from the collection end
                ' up in the delete list.
                If Me.Bewertungen.ContainsID(rs.GetInt32("ID")) = False Then
                    bewIDs.Add(rs.GetInt32("ID"))
                End If
                rs.MoveNext()
            Loop
            Bfct.DisposeRecordset(rs)
            rs = Nothing

            ' ids always has content when this branch runs, so the ID IN condition is appended
            ' every time here.
            If bewIDs.Count > 0 Then
                Dim ids As String = String.Empty
                For Each i As Integer In bewIDs
                    If Not String.IsNullOrEmpty(ids) Then ids &= ", "
                    ids &= i.ToString
                Next
                sql = New StringBuilder
                clause = Me.getClause
                If Not String.IsNullOrEmpty(ids) Then
                    clause.AppendFormat(" AND (ID IN ({0}))", ids)
                End If
                sql.AppendFormat("DELETE FROM {0}", "abaArtikelAnalysenMerkmaleBew")
                sql.AppendFormat(" WHERE {0}", clause.ToString)
                ' The delete runs before any rating is saved, so the table never holds both
                ' removed and newly saved ratings at once while this method runs.
                _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            End If
            bewIDs.Clear()
            bewIDs = Nothing

            ' Save is called on every rating regardless of its Dirty flag.
            For Each z In Me.Bewertungen
                If z.Save(errors) = False Then
                    err = True
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(errors.GetDescriptionSummary)
                End If
                z.Dirty = False
            Next
            ' Reset after all ratings were saved, matching the reset after loading.
            Me.Bewertungen.Dirty = False

            Return err = False
        Catch
            Throw
        Finally
            If Not rs Is Nothing Then Bfct.DisposeRecordset(rs)
        End Try
    End Function


    ''' <summary>
    ''' Brings the repetition type table in line with the collection: stored types missing from the
    ''' collection are deleted with one statement each, then each collection entry without a stored
    ''' row is inserted. Rows already present are only marked clean and no UPDATE is issued.
    ''' Example: stored D and W with a collection of W and M deletes D, skips W and inserts M.
    ''' </summary>
    Private Function saveWiederholungsTypen() As Boolean

        Dim clause As StringBuilder
        Dim sql As StringBuilder = New StringBuilder
        Dim fields As StringBuilder = New StringBuilder
        Dim values As StringBuilder = New StringBuilder

        Dim z As abaWiederholungsTyp
        Dim err As Boolean
        Dim rs As IGenericRecordset

        Try
            err = False

            '---[Set Clause string]------------------------------------------------------
            Dim wdhs As abaWiederholungsTypen = New abaWiederholungsTypen
            ' The plain key clause selects all stored types for this characteristic.
            clause = Me.getClause
            '---[Set sql Select query]--------------------------------------------------
            sql = New StringBuilder
            sql.AppendFormat("SELECT WiederholungsTyp FROM {0}", "abaArtikelAnalysenMerkmaleWdh")
            sql.AppendFormat(" WHERE {0}", clause.ToString)
            sql.Append(" ORDER BY WiederholungsTyp")
            '---[Execute query and Get Recordset]----------------------------------------
            rs = _man.MainDevice.GenericConnection.OpenRecordset(sql.ToString)

            Do While Not (rs.BOF Or rs.EOF)
                ' Compared by the type string; wdhs serves only as a temporary list of the strings
                ' to delete.
                If _wiederholungsTypen.Contains(rs.GetString("WiederholungsTyp")) = False Then
                    wdhs.Add(rs.GetString("WiederholungsTyp"))
                End If
                rs.MoveNext()
            Loop
            Bfct.DisposeRecordset(rs)

            If wdhs.Count > 0 Then
                sql = New StringBuilder
                sql.AppendFormat("DELETE FROM {0}", "abaArtikelAnalysenMerkmaleWdh")
                ' The literal {0} is a format placeholder that String.Format below fills per type
                ' with the key clause plus the type condition.
                sql.Append(" WHERE {0}")
                For Each z In wdhs
                    clause = Me.getClause
                    clause.AppendFormat(" AND (WiederholungsTyp = {0})", SqlStrings.ToSqlString(z.WiederholungsTyp))
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(String.Format(sql.ToString, clause.ToString))
                Next
            End If
            wdhs.Clear()
            wdhs = Nothing

            ' Each entry gets a RowExists check on key plus type; only missing ones are inserted.
            For Each z In Me.WiederholungsTypen
                clause = Me.getClause
                clause.AppendFormat(" AND (WiederholungsTyp = {0})", SqlStrings.ToSqlString(z.WiederholungsTyp))
                If _man.MainDevice.GenericConnection.Lookup.RowExists("MerkmalID", "abaArtikelAnalysenMerkmaleWdh", clause.ToString) Then
                    ' Update wird nicht benötigt
                Else
                    'Insert
                    fields = New StringBuilder
                    fields.Append("Mandant")
                    fields.Append(", Artikelnummer")
                    fields.Append(", AuspraegungID")
                    fields.Append(", MerkmalID")
                    fields.Append(", WiederholungsTyp")
                    values = New StringBuilder
                    values.Append(CStr(_man.Id))
                    values.AppendFormat(", {0}", SqlStrings.ToSqlString(_artikelnummer))
                    values.AppendFormat(", {0}", _auspraegungId)
                    values.AppendFormat(", {0}", _merkmalId)
                    values.AppendFormat(", {0}", SqlStrings.ToSqlString(z.WiederholungsTyp))
                    sql = New StringBuilder
                    ' Insert holds only the key columns and the type string, in the same order as
                    ' the field list.
                    sql.AppendFormat("INSERT INTO {0} ({1}) VALUES ({2})", "abaArtikelAnalysenMerkmaleWdh", fields.ToString, values.ToString)
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                End If
                z.Dirty = False
            Next
            ' The collection is marked clean once every entry was checked or inserted.
            _wiederholungsTypen.Dirty = False

            Return err = False
        Catch
            Throw
        End Try

    End Function

#End Region

#Region "private Methoden"

    ''' <summary>
    ''' Normalizes the value slots to the definition's Type before Save: slots not belonging to the
    ''' Type are set to Nothing (number, date) or the empty string (text), and for JaNein and
    ''' integer types the numeric slots are converted. Types not listed leave all slots as they are.
    ''' </summary>
    Private Sub validateValues()
        Try
            Select Case Me._abaAnalysenMerkmal.Type
                Case olUserType.JaNein
                    ' Convert.ToBoolean turns any non-zero decimal into True, which Visual Basic
                    ' stores back into the Decimal slot as -1, and zero into 0; so 5 becomes -1.
                    If _sollwertNum.HasValue Then _sollwertNum = Convert.ToBoolean(_sollwertNum.Value)
                    _sollwertDate = Nothing
                    _sollwertText = String.Empty
                    If _toleranzAbsolutMinNum.HasValue Then _toleranzAbsolutMinNum = Convert.ToBoolean(_toleranzAbsolutMinNum.Value)
                    _toleranzAbsolutMinDate = Nothing
                    _toleranzAbsolutMinText = String.Empty
                    If _toleranzAbsolutMaxNum.HasValue Then _toleranzAbsolutMaxNum = Convert.ToBoolean(_toleranzAbsolutMaxNum.Value)
                    _toleranzAbsolutMaxDate = Nothing
                    _toleranzAbsolutMaxText = String.Empty
                Case olUserType.ganze_Zahl
                    ' Convert.ToInt32 rounds to the nearest integer with ties to even, so 2.5
                    ' becomes 2 and 3.5 becomes 4; values beyond the Int32 range throw an
                    ' OverflowException.
                    If _sollwertNum.HasValue Then _sollwertNum = Convert.ToInt32(_sollwertNum.Value)
                    _sollwertDate = Nothing
                    _sollwertText = String.Empty
                    If _toleranzAbsolutMinNum.HasValue Then _toleranzAbsolutMinNum = Convert.ToInt32(_toleranzAbsolutMinNum.Value)
                    _toleranzAbsolutMinDate = Nothing
                    _toleranzAbsolutMinText = String.Empty
                    If _toleranzAbsolutMaxNum.HasValue Then _toleranzAbsolutMaxNum = Convert.ToInt32(_toleranzAbsolutMaxNum.Value)
                    _toleranzAbsolutMaxDate = Nothing
                    _toleranzAbsolutMaxText = String.Empty
                Case olUserType.Gross_ganze_Zahl
                    ' Same rounding as for ganze_Zahl, but with the Int64 range before an
                    ' OverflowException is thrown.
                    If _sollwertNum.HasValue Then _sollwertNum = Convert.ToInt64(_sollwertNum.Value)
                    _sollwertDate = Nothing
                    _sollwertText = String.Empty
                    If _toleranzAbsolutMinNum.HasValue Then _toleranzAbsolutMinNum = Convert.ToInt64(_toleranzAbsolutMinNum.Value)
                    _toleranzAbsolutMinDate = Nothing
                    _toleranzAbsolutMinText = String.Empty
                    If _toleranzAbsolutMaxNum.HasValue Then _toleranzAbsolutMaxNum = Convert.ToInt64(_toleranzAbsolutMaxNum.Value)
                    _toleranzAbsolutMaxDate = Nothing
                    _toleranzAbsolutMaxText = String.Empty
                ' Decimal numbers keep their full precision; only the text and date slots are
                ' emptied.
                Case olUserType.Zahl
                    _sollwertDate = Nothing
                    _sollwertText = String.Empty
                    _toleranzAbsolutMinDate = Nothing
                    _toleranzAbsolutMinText = String.Empty
                    _toleranzAbsolutMaxDate = Nothing
                    _toleranzAbsolutMaxText = String.Empty
                ' Datum keeps only the date slots.
                Case olUserType.Datum
                    _sollwertNum = Nothing
                    _sollwertText = String.Empty
                    _toleranzAbsolutMinNum = Nothing
                    _toleranzAbsolutMinText = String.Empty
                    _toleranzAbsolutMaxNum = Nothing
                    _toleranzAbsolutMaxText = String.Empty
                ' Text keeps only the text slots; their length is limited later by ValueToSql, not
                ' here.
                Case olUserType.Text
                    _sollwertNum = Nothing
                    _sollwertDate = Nothing
                    _toleranzAbsolutMinNum = Nothing
                    _toleranzAbsolutMinDate = Nothing
                    _toleranzAbsolutMaxNum = Nothing
                    _toleranzAbsolutMaxDate = Nothing
            End Select
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Renders one slot as a SQL literal using the definition's Type and the given column type via
    ''' ConvertPropertyValueToSql. For a Text characteristic non-null values are first cut to the
    ''' definition's Size, so Size 5 turns Probe12 into Probe. Any exception during truncation or
    ''' conversion yields the literal NULL, so an unconvertible value is saved as NULL rather than
    ''' stopping Save.
    ''' </summary>
    Private Function ValueToSql(ByVal wert As Object, ByVal sqlTyp As sqlServerTypes) As String
        Try
            If Not wert Is Nothing AndAlso _abaAnalysenMerkmal.Type = olUserType.Text Then
                wert = Left(CStr(wert), _abaAnalysenMerkmal.Size)
            End If
            ValueToSql = belnetor.OfficeLine.Integration.BasicFunctions.ConvertPropertyValueToSql(wert, _abaAnalysenMerkmal.Type, sqlTyp)
        Catch ex As Exception
            ValueToSql = "NULL"
        End Try

    End Function
#End Region

End Class
