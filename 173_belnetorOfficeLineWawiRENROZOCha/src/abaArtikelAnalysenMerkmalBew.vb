Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration.abaEnum
Imports belnetor.OfficeLine.Wawi.abaTools


''' <summary>
''' Enthält die details zur ein einen Analysen-Merkmal der Produkte
''' </summary>
Public Class abaArtikelAnalysenMerkmalBewertung
    Private Const _modulname As String = "abaArtikelAnalysenMerkmalBew"

#Region "Variablen"
    Private _man As Mandant
    Private _id As Integer
    Private _artikelnummer As String = String.Empty
    Private _auspraegungId As Integer
    Private _merkmalId As Integer
    Private _abaArtikelAnalysenMerkmal As abaArtikelAnalysenMerkmal

    Private _operator As String
    Private _wertNum As System.Nullable(Of Decimal)
    Private _wertText As String
    Private _wertDate As System.Nullable(Of Date)

    Private _bewertung As Decimal

    Private _dirty As Boolean
#End Region


#Region "Properties"
    ''' <summary>
    ''' Interne Id der abaArtikelAnalysenMerkmalBewertung
    ''' </summary>
    Public ReadOnly Property ID As Integer
        Get
            ID = _id
        End Get
    End Property
    ''' <summary>
    ''' Interne Id des Merkmals
    ''' </summary>
    Public Property MerkmalId As Integer
        Get
            MerkmalId = _merkmalId
        End Get
        Set(value As Integer)

            Dim errors As New ApplicationStateInfo

            ' Initialize must have run, since after Dispose the linked characteristic is
            ' Nothing and any change here fails.
            If _merkmalId <> value Then

                ' The linked characteristic is cleared first, so it never describes the old
                ' key. It is loaded again only when a Merkmal ID above zero and a non-empty
                ' article number are both present.
                _abaArtikelAnalysenMerkmal.Clear()
                _merkmalId = value

                If _merkmalId > 0 And String.IsNullOrEmpty(_artikelnummer) = False Then

                    ' If this load fails, the new Merkmal ID is already stored, the linked
                    ' characteristic stays cleared and Dirty is not set, because the exception
                    ' is raised before Dirty is set.
                    If _abaArtikelAnalysenMerkmal.Load(_artikelnummer, _auspraegungId, _merkmalId, False, errors) = False Then Throw New ApplicationException(errors.GetDescriptionSummary)

                End If
                _dirty = True
            End If

        End Set
    End Property

    ''' <summary>
    ''' Artikelnummer
    ''' </summary>
    Public Property Artikelnummer As String
        Get
            Artikelnummer = _artikelnummer
        End Get
        Set(value As String)

            Dim errors As New ApplicationStateInfo

            If Not String.Equals(ConversionHelper.ToString(_artikelnummer), ConversionHelper.ToString(value)) Then

                ' Same clear-then-reload rule as MerkmalId, keyed on the new article number.
                _abaArtikelAnalysenMerkmal.Clear()
                _artikelnummer = value

                If _merkmalId > 0 And String.IsNullOrEmpty(_artikelnummer) = False Then

                    If _abaArtikelAnalysenMerkmal.Load(_artikelnummer, _auspraegungId, _merkmalId, False, errors) = False Then Throw New ApplicationException(errors.GetDescriptionSummary)

                End If
                _dirty = True
            End If

        End Set
    End Property

    Public Property AuspraegungId As Integer
        Get
            AuspraegungId = _auspraegungId
        End Get
        Set(value As Integer)

            Dim errors As New ApplicationStateInfo
            If value <> _auspraegungId Then

                ' Same clear-then-reload rule as MerkmalId, keyed on the new Auspraegung ID.
                _abaArtikelAnalysenMerkmal.Clear()
                _auspraegungId = value

                If _merkmalId > 0 And String.IsNullOrEmpty(_artikelnummer) = False Then

                    If _abaArtikelAnalysenMerkmal.Load(_artikelnummer, _auspraegungId, _merkmalId, False, errors) = False Then Throw New ApplicationException(errors.GetDescriptionSummary)

                End If

                _dirty = True
            End If
        End Set
    End Property


    Public ReadOnly Property abaArtikelAnalysenMerkmal As abaArtikelAnalysenMerkmal
        Get

            abaArtikelAnalysenMerkmal = _abaArtikelAnalysenMerkmal

        End Get
    End Property

    ''' <summary>
    ''' Zeigt an, ob sich Daten dieses Objekts geändert haben, seit die Eigenschaft zuletzt zurückgesetzt wurde.
    ''' </summary>
    Public Property Dirty As Boolean
        Get
            Dirty = _dirty
        End Get
        Set(ByVal value As Boolean)
            _dirty = value
        End Set
    End Property

    ''' <summary>
    ''' Vergleichs operator 
    ''' </summary>
    Public Property VergleichsOperator As String
        Get
            VergleichsOperator = _operator
        End Get
        Set(value As String)
            If Not String.Equals(ConversionHelper.ToString(_operator), ConversionHelper.ToString(value)) Then
                _operator = value
                _dirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Numerischer Auspraegung
    ''' </summary>
    Public Property WertNum As System.Nullable(Of Decimal)
        Get
            WertNum = _wertNum
        End Get
        Set(value As System.Nullable(Of Decimal))
            ' Shared Equals compares the boxed values, so Nothing on both sides counts as
            ' unchanged and does not set Dirty.
            If Not Equals(_wertNum, value) Then
                _wertNum = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Textuauspraegung
    ''' </summary>
    Public Property WertText As String
        Get
            WertText = _wertText
        End Get
        Set(value As String)
            Try
                If Not String.Equals(ConversionHelper.ToString(_wertText), ConversionHelper.ToString(value)) Then
                    _wertText = value
                    _dirty = True
                End If
            Catch ex As Exception
                Call ex.CatchException("", MsgBoxStyle.OkOnly)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Datum Auspraegung
    ''' </summary>
    Public Property WertDate As System.Nullable(Of DateTime)
        Get
            WertDate = _wertDate
        End Get
        Set(value As System.Nullable(Of DateTime))
            ' Same comparison rule as WertNum.
            If Not Equals(_wertDate, value) Then
                _wertDate = value
                _dirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Wert ausgaben
    ''' </summary>
    Public ReadOnly Property Wert As Object
        Get


            ' Any type other than text or date yields the numeric value. The linked
            ' characteristic and its abaAnalysenMerkmal must be set.
            Select Case _abaArtikelAnalysenMerkmal.abaAnalysenMerkmal.Type

                Case olUserType.olUserTypeText
                    Wert = _wertText
                Case olUserType.olUserTypeDate
                    Wert = _wertDate
                Case Else
                    Wert = _wertNum
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Bewertung
    ''' </summary>
    Public Property Bewertung As Decimal
        Get
            Bewertung = _bewertung
        End Get
        Set(value As Decimal)
            If _bewertung <> value Then
                _bewertung = value
                _dirty = True
            End If
        End Set
    End Property
#End Region

#Region "Funktionen"
    ''' <summary>
    ''' Diese Funktion initialisiert die Klasse abaArtikelAnalysenMerkmal und fügt den Mandanten dem internen Mandanten-Objekt von Officeline hinzu.
    ''' </summary>
    ''' <param name="man">Eine gültige Mandanteninstanz</param>
    ''' <returns>True bei Erfolg, andernfalls False</returns>
    Public Function Initialize(ByVal man As Mandant) As Boolean
        ' This is checked outside the Try, so a missing Mandant reaches the caller as an
        ' exception rather than a False result.
        If man Is Nothing Then Throw New ArgumentNullException("man")

        Try
            ' Dispose clears all keys and values first. Calling Initialize again on a used
            ' instance therefore discards its state and replaces the linked characteristic
            ' with a new one.
            Call Dispose()

            _man = man

            _abaArtikelAnalysenMerkmal = New abaArtikelAnalysenMerkmal
            _abaArtikelAnalysenMerkmal.Initialize(_man)

            Initialize = True
        Catch ex As Exception
            Call ex.CatchException("", MsgBoxStyle.OkOnly)
            Initialize = False
        End Try
    End Function


    ''' <summary>
    ''' Diese Funktion initialisiert die Klasse abaArtikelAnalysenMerkmalBewertung und fügt den Mandanten dem internen Mandanten-Objekt von Officeline hinzu.
    ''' </summary>
    ''' <param name="man">Eine gültige Mandanteninstanz</param>
    Public Function Initialize(ByVal man As Mandant, ByVal artikelAnalysenMerkmal As abaArtikelAnalysenMerkmal) As Boolean
        ' This is checked before Initialize(man) runs, so with Nothing the instance is left
        ' unchanged.
        If artikelAnalysenMerkmal Is Nothing Then Throw New ArgumentNullException("ArtikelAnalysenMerkmal")

        Initialize = Initialize(man)

        ' The passed characteristic is used in place of the one Initialize(man) created. Its
        ' keys are written to the fields directly, so the setters neither reload it nor set
        ' Dirty.
        _abaArtikelAnalysenMerkmal = artikelAnalysenMerkmal
        _artikelnummer = artikelAnalysenMerkmal.Artikelnummer
        _auspraegungId = artikelAnalysenMerkmal.AuspraegungId
        _merkmalId = artikelAnalysenMerkmal.MerkmalID

    End Function
    ''' <summary>
    ''' Löscht den abaArtikelAnalysenMerkmalBewertung aus der Datenbank
    ''' </summary>
    Public Function Delete(ByVal id As Integer, errors As ApplicationStateInfo) As Boolean

        Dim errWhereExpression As New System.Text.StringBuilder
        Dim statement As New System.Text.StringBuilder
        Dim bError As Boolean = False


        Try
            ' Passing Nothing collects the messages in a local object the caller never sees.
            If errors Is Nothing Then errors = New ApplicationStateInfo

            If bError = False Then
                'WHERE Abschnitt bauen
                errWhereExpression = New System.Text.StringBuilder
                ' The row is matched by Mandant and the given id, not by this instance's own
                ' ID. The instance's fields are not touched.
                errWhereExpression.AppendFormat("(Mandant = {0})", _man.Id)
                errWhereExpression.AppendFormat(" AND (ID = {0})", id)

                'Statement bauen
                statement = New System.Text.StringBuilder
                statement.AppendFormat("DELETE FROM {0}", "abaArtikelAnalysenMerkmaleBew")
                statement.AppendFormat(" WHERE {0}", errWhereExpression.ToString)

                Try

                    ' The affected row count is not checked, so deleting an ID that does not
                    ' exist still returns True.
                    _man.MainDevice.GenericConnection.ExecuteNonQuery(statement.ToString)

                Catch ex As Exception

                    bError = True
                    errors.AppendErrorWithSource(5202, String.Format(My.Resources.NLS_DeleteFailed, "Analysen-Bewertung", ex.Message), "abaArtikelAnalysenMerkmalBew::Delete")

                End Try

            End If
            'Rückgabewert
            Delete = (bError = False)

        Catch ex As Exception
            Call ex.CatchException("", MsgBoxStyle.OkOnly)
            Delete = False
        End Try

    End Function

    ''' <summary>
    ''' Diese Funktion lädt die Eigenschaften für eine Instanz von abaArtikelAnalysenMerkmalBewertungen.
    ''' </summary>
    ''' <param name="id">Die ID der zu ladenden Bewertung</param>
    ''' <param name="errors">Liste der aufgetretener Fehler (Outputparameter)</param>
    ''' <returns>True bei Erfolg, andernfalls False</returns>
    Public Function Load(ByVal id As Integer, _
                          ByVal errors As ApplicationStateInfo) As Boolean

        Dim errWhereExpression As New System.Text.StringBuilder
        Dim statement As New System.Text.StringBuilder
        Dim record As IGenericRecordset = Nothing
        Dim bNotFound As Boolean
        Dim originalID As Integer

        Try
            ' This is thrown inside the Try, so an ID of zero or below ends in the shared
            ' handler with a False result instead of reaching the caller.
            If id <= 0 Then Throw New ArgumentException("ID")

            bNotFound = False

            If errors Is Nothing Then errors = New ApplicationStateInfo

            ' Clear(False) resets the ID and values but keeps the article, Auspraegung and
            ' Merkmal keys, so the setters below only reload when a key actually differs.
            originalID = id

            'Datenbestand löschen
            Call Clear(False)

            'WHERE Abschnitt bauen
            errWhereExpression = New System.Text.StringBuilder
            errWhereExpression.AppendFormat("(Mandant = {0})", _man.Id)
            errWhereExpression.AppendFormat(" AND (ID = {0})", originalID)

            'Statement bauen
            statement.AppendFormat("SELECT * FROM {0}", "abaArtikelAnalysenMerkmaleBew")
            statement.AppendFormat(" WHERE {0}", errWhereExpression.ToString)

            record = _man.MainDevice.GenericConnection.OpenRecordset(statement.ToString)

            If record.BOF = False And record.EOF = False Then

                ' The three keys below go through the property setters. Each setter whose key
                ' differs clears the linked characteristic and reloads it, and it throws if
                ' that load fails. The exception ends Load with False. Because the setters
                ' also set Dirty, the flag is reset to False further down.
                _id = originalID
                ' Artikelnummer
                If record.IsDBNull("Artikelnummer") Then
                    Artikelnummer = String.Empty
                Else
                    Artikelnummer = record.GetString("Artikelnummer")
                End If
                ' AuspraegungID
                If record.IsDBNull("AuspraegungID") Then
                    AuspraegungId = 0
                Else
                    AuspraegungId = record.GetInt32("AuspraegungID")
                End If
                ' MerkmalID
                If record.IsDBNull("MerkmalID") Then
                    MerkmalId = 0
                Else
                    MerkmalId = record.GetInt32("MerkmalID")
                End If

                ' WertNum
                If record.IsDBNull("WertNum") Then
                    _wertNum = Nothing
                Else
                    _wertNum = CType(record.GetValue("WertNum"), Decimal)
                End If

                ' WertText
                If record.IsDBNull("WertText") Then
                    _wertText = Nothing
                Else
                    _wertText = record.GetString("WertText")
                End If

                ' WertDate
                If record.IsDBNull("WertDate") Then
                    _wertDate = Nothing
                Else
                    _wertDate = record.GetDateTime("WertDate")
                End If

                ' Bewertung
                If record.IsDBNull("Bewertung") Then
                    ' A NULL rating becomes 0, since Nothing assigned to a Decimal is zero.
                    ' The rating cannot report a missing value the way the other value fields
                    ' can.
                    _bewertung = Nothing
                Else
                    _bewertung = CType(record.GetValue("Bewertung"), Decimal)
                End If

                'Operator
                If record.IsDBNull("Operator") Then
                    _operator = Nothing
                Else
                    _operator = record.GetString("Operator")
                End If
            Else
                ' When no row is found, the ID stays 0 and the values stay cleared, while the
                ' keys from before remain.
                bNotFound = True
            End If

            DisposeRecordset(record)
            record = Nothing

            If bNotFound Then
                errors.AppendErrorWithSource(5201, String.Format(My.Resources.NLS_LoadFailed, "Analysen-Bewertung", ""), "abaArtikelAnalysenMerkmalBew::Load")
            End If

            'Status aktualisieren
            _dirty = False

            Load = (bNotFound = False) 'Artikelanalysenmerkmal wurde gefunden

        Catch ex As Exception
            If record IsNot Nothing Then DisposeRecordset(record)
            Call ex.CatchException("", MsgBoxStyle.OkOnly)
            Load = False
        End Try

    End Function
    ''' <summary>
    ''' Diese Funktion speichert die Eigenschaften für eine Instanz von abaArtikelAnalysenMerkmalBewertung.
    ''' </summary>
    ''' <param name="errors">Liste der aufgetretener Fehler (Outputparameter)</param>
    ''' <returns>True bei Erfolg, andernfalls False</returns>
    Public Function Save(ByVal errors As ApplicationStateInfo) As Boolean
        'lokale Variablen
        Dim errStatement As New System.Text.StringBuilder
        Dim errWhereExpression As System.Text.StringBuilder
        Dim errFieldsToInsert As New System.Text.StringBuilder
        Dim errValuesToInsert As New System.Text.StringBuilder
        Dim bError As Boolean

        Try
            ' An empty operator is stored as "=" in the field and in the database. Clear sets
            ' it to String.Empty, so a cleared instance always saves "=".
            bError = False

            'Errors instanziieren, wenn noch nicht geschehen
            If errors Is Nothing Then errors = New ApplicationStateInfo

            'Neue ID vergeben, wenn noch keine vorhanden
            If _id <= 0 Then _id = Basic.BasicFunctions.GetChargenTan(_man, "abaArtikelAnalysenMerkmaleBew", 1)
            ' Standard setzen, wir hier nichts gesetzt
            If String.IsNullOrEmpty(_operator) Then _operator = "="

            'Statement zum Prüfen ob der abaArtikelAnalysenMerkmaleBewertungen bereits existiert, bauen
            errWhereExpression = New System.Text.StringBuilder
            ' A missing ID is assigned before this check, so a new instance is looked up under
            ' its fresh ID and takes the INSERT branch when no such row exists.
            errWhereExpression.AppendFormat("(Mandant = {0})", _man.Id)
            errWhereExpression.AppendFormat(" AND (ID = {0})", _id)

            'Prüfen ob der abaArtikelAnalysenMerkmaleBewertungen bereits existiert
            If _man.MainDevice.GenericConnection.Lookup.RowExists("ID", "abaArtikelAnalysenMerkmaleBew", errWhereExpression.ToString) = True Then
                'Update
                'UPDATE-Statement bauen
                errStatement = New System.Text.StringBuilder
                ' Mandant and ID are left as they are; only the key and value columns are
                ' rewritten.
                errStatement.AppendFormat(" UPDATE {0}", "abaArtikelAnalysenMerkmaleBew")
                errStatement.AppendFormat(" SET Artikelnummer = {0}", SqlStrings.ToSqlString(_artikelnummer))
                errStatement.AppendFormat(", AuspraegungID = {0}", _auspraegungId)
                errStatement.AppendFormat(", MerkmalID = {0}", _merkmalId)
                ' Operator
                errStatement.AppendFormat(", Operator = {0}", ValueToSql(_operator, sqlServerTypes.sqlVarChar))
                ' WertNum
                errStatement.AppendFormat(", WertNum = {0}", ValueToSql(_wertNum, sqlServerTypes.sqlFloat))
                ' WertText
                errStatement.AppendFormat(", WertText = {0}", ValueToSql(_wertText, sqlServerTypes.sqlVarChar))
                ' WertDate
                errStatement.AppendFormat(", WertDate = {0}", ValueToSql(_wertDate, sqlServerTypes.sqlDateTime))
                'Bewertung
                errStatement.AppendFormat(", Bewertung = {0}", ValueToSql(_bewertung, sqlServerTypes.sqlFloat))

                errStatement.AppendFormat(" WHERE {0}", errWhereExpression.ToString)

                'Update ausführen
                _man.MainDevice.GenericConnection.ExecuteNonQuery(errStatement.ToString)
            Else
                'Insert
                'FieldsToInsert bauen
                errFieldsToInsert = New System.Text.StringBuilder
                errFieldsToInsert.Append("Mandant")
                errFieldsToInsert.Append(", ID")
                errFieldsToInsert.Append(", Artikelnummer")
                errFieldsToInsert.Append(", AuspraegungID")
                errFieldsToInsert.Append(", MerkmalID")
                errFieldsToInsert.Append(", Operator")
                errFieldsToInsert.Append(", WertNum")
                errFieldsToInsert.Append(", WertText")
                errFieldsToInsert.Append(", WertDate")
                errFieldsToInsert.Append(", Bewertung")

                'Values bauen
                errValuesToInsert = New System.Text.StringBuilder
                ' The values must follow the field list above one for one, in the same order.
                errValuesToInsert.Append(CType(_man.Id, String))
                errValuesToInsert.AppendFormat(", {0}", _id)
                errValuesToInsert.AppendFormat(", {0}", SqlStrings.ToSqlString(_artikelnummer))
                errValuesToInsert.AppendFormat(", {0}", _auspraegungId)
                errValuesToInsert.AppendFormat(", {0}", _merkmalId)
                ' Operator
                errValuesToInsert.AppendFormat(", {0}", ValueToSql(_operator, sqlServerTypes.sqlVarChar))
                ' WertNum
                errValuesToInsert.AppendFormat(", {0}", ValueToSql(_wertNum, sqlServerTypes.sqlFloat))
                ' WertText
                errValuesToInsert.AppendFormat(", {0}", ValueToSql(_wertText, sqlServerTypes.sqlVarChar))
                ' WertDate
                errValuesToInsert.AppendFormat(", {0}", ValueToSql(_wertDate, sqlServerTypes.sqlDateTime))
                'Bewertung
                errValuesToInsert.AppendFormat(", {0}", ValueToSql(_bewertung, sqlServerTypes.sqlFloat))

                'Insert-Statement bauen
                errStatement = New System.Text.StringBuilder
                errStatement.AppendFormat("INSERT INTO {0} ({1}) VALUES ({2})", "abaArtikelAnalysenMerkmaleBew", errFieldsToInsert.ToString, errValuesToInsert.ToString)

                'Insert ausführen
                _man.MainDevice.GenericConnection.ExecuteNonQuery(errStatement.ToString)
            End If

            'Status aktualisieren
            _dirty = False

            'Rückgabewert setzen
            Save = (bError = False)
        Catch ex As Exception
            Call ex.CatchException("", MsgBoxStyle.OkOnly)
            Save = False
        End Try

    End Function

    ''' <summary>
    ''' Setzt die Werte der aktuellen Instanz zurück
    ''' </summary>
    Public Sub Clear(ByVal all As Boolean)
        Try
            ' The ID is reset even when all is False, so a following Save assigns a new ID and
            ' inserts.
            _id = 0

            If all = True Then
                _artikelnummer = String.Empty
                _auspraegungId = 0
                _merkmalId = 0
                ' An existing linked characteristic is kept as it is, not cleared, even though
                ' its keys are reset here. A new one is only created when none exists.
                If _abaArtikelAnalysenMerkmal IsNot Nothing Then
                Else
                    _abaArtikelAnalysenMerkmal = New abaArtikelAnalysenMerkmal

                End If
            End If

            _operator = String.Empty
            _wertNum = Nothing
            _wertText = String.Empty
            _wertDate = Nothing
            ' Assigning Nothing sets the Decimal rating to 0.
            _bewertung = Nothing
            _dirty = False

        Catch ex As Exception
            Call ex.CatchException("", MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' Kopiert die Eigenschaftswerte von der übergebenen Instanz.
    ''' </summary>
    ''' <param name="source">Quelle, von der die Daten kopiert werden. Darf nicht null sein.</param>
    ''' <param name="onlyInfos">Gibt an, ob nur Info-Felder kopiert werden</param>
    ''' <remarks>
    ''' Die ID wird nur übernommen, wenn onlyInfos=False
    ''' gesetzt ist.
    ''' </remarks>
    Public Sub CopyValues(ByVal source As abaArtikelAnalysenMerkmalBewertung, ByVal onlyInfos As Boolean)
        Try
            'Nur mit einer gültigen Quelle arbeiten
            If source Is Nothing Then Return

            With source
                If onlyInfos = False Then
                    ' The ID is copied into the field directly and does not set Dirty. The
                    ' other values go through the setters and set Dirty only where they
                    ' differ. The article, Auspraegung and Merkmal keys are never copied.
                    _id = .ID
                End If

                Me.VergleichsOperator = .VergleichsOperator
                Me.WertNum = .WertNum
                Me.WertText = .WertText
                Me.WertDate = .WertDate
                Me.Bewertung = .Bewertung

            End With
        Catch ex As Exception
            Call ex.CatchException("", MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Setzt die Werte zurück und gibt den Mandanten und das Artikel-Analysenmerkmal frei
    ''' </summary>
    Public Sub Dispose()
        Call Clear(True)

        ' After this the instance needs Initialize again. The key setters, Wert and Save
        ' depend on the Mandant and the linked characteristic.
        _man = Nothing
        _abaArtikelAnalysenMerkmal = Nothing
    End Sub

#End Region

    Private Function ValueToSql(ByVal wert As Object, ByVal sqlTyp As sqlServerTypes) As String
        Try

            ' When the characteristic is text-typed, the WertText value passed here is cut
            ' to Size characters. With Size 3, "abcdef" is written as "abc".
            If Not wert Is Nothing AndAlso wert Is _wertText AndAlso _abaArtikelAnalysenMerkmal.abaAnalysenMerkmal.Type = olUserType.olUserTypeText Then
                wert = Left(CType(wert, String), _abaArtikelAnalysenMerkmal.abaAnalysenMerkmal.Size)

            End If

            ValueToSql = Integration.BasicFunctions.ConvertPropertyValueToSql(wert, _abaArtikelAnalysenMerkmal.abaAnalysenMerkmal.Type, sqlTyp)
        Catch ex As Exception
            Call ex.CatchException("", MsgBoxStyle.OkOnly)
            ' On any failure the column is written as SQL NULL, and the statement is still
            ' executed.
            ValueToSql = "NULL"
        End Try
    End Function
End Class

''' <summary>
''' Verwaltet eine Liste von abaArtikelAnalysenMerkmalBewertung-Instanzen
''' </summary>
Public Class abaArtikelAnalysenMerkmalBewertungen
    Inherits List(Of abaArtikelAnalysenMerkmalBewertung)
    ''' <summary>
    ''' This is set by Add and the removal methods, and item changes are picked up by the Dirty
    ''' getter. These members shadow List(Of T), so calls through a List(Of ...) reference run
    ''' the base methods and leave this flag alone.
    ''' </summary>
    Private _dirty As Boolean = False

    ''' <summary>
    ''' Liefert ob der aktuell geladene Bestand an abaArtikelAnalysenMerkmalBewertungenn eine bestimmte Id enthält
    ''' </summary>
    ''' <param name="ID">ID oder null für die Überprüfung des aktuellen Bestandes</param>
    ''' <remarks>Die Funktion iteriert über den geladenen Bestand, es werden keine Daten über Datenbankabfragen ermittelt</remarks>
    ''' <returns>True, wenn die Instanz gefunden wurde, andernfalls False</returns>
    Public Function ContainsID(ByVal ID As Integer) As Boolean
        ' This compares the in-memory ID only. Items that were neither loaded nor saved have
        ' ID 0, so ContainsID(0) is True whenever such an item is present.
        For Each abaArtikelAnalysenMerkmalBewertung As abaArtikelAnalysenMerkmalBewertung In Me
            If abaArtikelAnalysenMerkmalBewertung.ID = ID Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Die Methode löscht aus der Liste alle abaArtikelAnalysenMerkmalBewertungen
    ''' </summary>
    Public Overloads Sub Clear()
        'Instanzen freigeben und aus der Liste entfernen
        For i As Integer = Count - 1 To 0 Step -1
            ' The loop walks backwards because each RemoveAt shifts later items down. Each
            ' item is disposed before it is removed.
            Dim abaArtikelAnalysenMerkmalBewertung As abaArtikelAnalysenMerkmalBewertung = Me.Item(i)

            If Not abaArtikelAnalysenMerkmalBewertung Is Nothing Then
                abaArtikelAnalysenMerkmalBewertung.Dispose()
            End If

            'Mit RemoveAt um Dirty-Flag zu setzen
            Me.RemoveAt(i)
            ' This is set only when there was at least one item, so clearing an empty list
            ' leaves Dirty as it was.
            _dirty = True
        Next
        'Liste löschen
        MyBase.Clear()
    End Sub


    ''' <summary>
    ''' Eine abaArtikelAnalysenMerkmalBewertung der Liste hinzufügen
    ''' </summary>
    ''' <param name="bew">abaArtikelAnalysenMerkmalBewertunge-Instanz</param>
    ''' <remarks>Wirft eine Ausnahme, wenn das Artikel-Analysenmerkmal nicht initialisiert ist</remarks>
    Public Overloads Sub Add(ByVal bew As abaArtikelAnalysenMerkmalBewertung)
        ' bew must not be Nothing, and its linked characteristic must be set, which requires
        ' Initialize on the item.
        If bew.abaArtikelAnalysenMerkmal Is Nothing Then Throw New OfficeLineException("Artikel-Analysenmerkmal is nicht initialisiert")
        MyBase.Add(bew)

        _dirty = True
    End Sub

    ''' <summary>
    ''' Fügt mehrere abaArtikelAnalysenMerkmalBewertung-Instanzen der Liste hinzu.
    ''' </summary>
    Public Shadows Sub AddRange(ByVal collection As IEnumerable(Of abaArtikelAnalysenMerkmalBewertung))
        ' Each item goes through Add, so when one item fails, the items before it stay in the
        ' list.
        For Each o As abaArtikelAnalysenMerkmalBewertung In collection
            Me.Add(o)
        Next
    End Sub

    ''' <summary>
    ''' Zeigt an, ob sich Daten irgendeiner Instanz in dieser Liste geändert haben, seit die Eigenschaft zuletzt zurückgesetzt wurde.
    ''' </summary>
    Public Property Dirty() As Boolean
        Get
            ' Once any item is found dirty, the list flag latches to True. Setting Dirty to
            ' False resets only this flag, and the next read turns it True again while any
            ' item is still dirty.
            If Me._dirty = False Then
                For Each o As abaArtikelAnalysenMerkmalBewertung In Me
                    If o.Dirty Then
                        Me._dirty = True
                        Exit For
                    End If
                Next
            End If

            Dirty = Me._dirty
        End Get
        Set(ByVal value As Boolean)
            Me._dirty = value
        End Set
    End Property

    ''' <summary>
    ''' Entfernt die erste Instanz von abaArtikelAnalysenMerkmalBewertung aus der Liste.
    ''' </summary>
    ''' <param name="item">Zu entfernende Instanz. Darf nicht null sein. </param>
    Public Shadows Sub Remove(ByVal item As abaArtikelAnalysenMerkmalBewertung)
        ' Dirty is set even when the item was not in the list.
        MyBase.Remove(item)
        _dirty = True
    End Sub

    ''' <summary>
    ''' Entfernt das abaArtikelAnalysenMerkmalBewertung-Element am angegebenen Index aus der Liste.
    ''' </summary>
    ''' <param name="index">Der nullbasierte Index des zu entfernenden abaArtikelAnalysenMerkmalBewertung-Elements. Darf nicht kleiner als null oder größer oder gleich Count sein.</param>
    Public Shadows Sub RemoveAt(ByVal index As Integer)
        MyBase.RemoveAt(index)
        _dirty = True
    End Sub

    ''' <summary>
    ''' Kann nicht verwendet werden, löst eine Ausnahme aus
    ''' </summary>
    Public Shadows Sub RemoveAll()
        ' Through this type every RemoveAll overload is hidden by name, and this one throws.
        Throw New NotSupportedException
    End Sub
    ''' <summary>
    ''' Kann nicht verwendet werden, löst eine Ausnahme aus
    ''' </summary>
    Public Shadows Sub RemoveRange()
        ' Through this type every RemoveRange overload is hidden by name, and this one throws.
        Throw New NotSupportedException
    End Sub
End Class
