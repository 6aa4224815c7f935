' Holds one entry of a UiProtokoll and persists it as one row of that protocol's table. The entry
' carries a business key cut to 50 characters, a message, a source and a trace level. It reads the
' table name, protocol id and import id from its parent collection, and takes its row ID from the
' "#n" key that the parent assigns. Save picks UPDATE or INSERT by checking whether the row
' exists, and builds the statement as SQL text with string values passed through
' SqlStrings.ToSqlString.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Imports System.Text

Namespace BusinessLogic

    Public Class UiProtokollItem

        ''' <summary>
        ''' Limit applied by the Key setter before the value is stored as Schluessel.
        ''' </summary>
        Private Const MaxLenKey As Integer = 50

        Private _man As Mandant
        Private _parent As UiProtokoll
        Private _collectionKey As String
        Private _meldungsTyp As TraceLevel
        Private _key As String
        Private _meldung As String
        Private _source As String

        ''' <summary>
        ''' Leaves _man and _parent as Nothing. Save needs both, so Initialize and Parent must be
        ''' set before saving an item made this way.
        ''' </summary>
        Public Sub New()

        End Sub

        '#############################################################################################################
        Public Sub New(man As Mandant, parent As UiProtokoll)
            Initialize(man)
            _parent = parent
        End Sub

        '#############################################################################################################
        Public Property CollectionKey() As String
            Get
                Return _collectionKey
            End Get
            Set
                _collectionKey = Value
            End Set
        End Property

        '#############################################################################################################
        Public Property Parent() As UiProtokoll
            Get
                Return _parent
            End Get
            Set
                _parent = Value
            End Set
        End Property

        '#############################################################################################################
        Public ReadOnly Property Id() As Integer
            Get
                ' Drops the one-character prefix and parses the rest, for example "#12" becomes
                ' "12" and then 12. It throws for an item that was never keyed by a collection or
                ' whose key has no number after the prefix.
                Return Integer.Parse(Mid(CollectionKey, Len("#") + 1))
            End Get
        End Property

        '#############################################################################################################
        Public Property Key() As String
            Get
                Return _key
            End Get
            Set
                _key = value
                ' A longer value keeps only its first 50 characters, for example a 60-character
                ' key loses its last 10. Assigning Nothing throws on the Length check.
                If _key.Length > MaxLenKey Then
                    _key = _key.Substring(0, MaxLenKey)
                End If
            End Set
        End Property

        '#############################################################################################################
        Public Property Meldung() As String
            Get
                Return _meldung
            End Get
            Set
                _meldung = Value
            End Set
        End Property

        '#############################################################################################################
        Public Property Source() As String
            Get
                Return _source
            End Get
            Set
                _source = Value
            End Set
        End Property

        '#############################################################################################################
        Public Property MeldungsTyp As TraceLevel
            Get
                Return _meldungsTyp
            End Get
            Set
                _meldungsTyp = Value
            End Set
        End Property

        '#############################################################################################################
        Public Sub Initialize(man As Mandant)
            Try
                _man = man

            Catch ex As Exception
                Throw
            End Try
        End Sub

        '#############################################################################################################
        ''' <summary>
        '''     Speichert den Protokolleintrag in der Protokolltabelle
        ''' </summary>
        ''' <returns>Bool, ob speichern erfolgreich</returns>
        Public Function Save() As Boolean

            ' Variable für das SQL-Statement
            Dim updateSql As StringBuilder

            ' Variablen für InsertPart
            Dim insertPartField As StringBuilder
            Dim insertPartValues As StringBuilder

            ' Variable für Where-Klausel
            Dim whereClause As StringBuilder

            ' Datenbankverbindung
            Dim myCon As GenericConnection

            Dim use2ndCon As Boolean = False

            Try
                ' Variableninitialisierung
                insertPartField = New StringBuilder
                insertPartValues = New StringBuilder
                updateSql = New StringBuilder
                whereClause = New StringBuilder
                ' The where clause built next identifies the row by Mandant, ProtokollID and ID.
                ' RowExists on that clause picks UPDATE for an entry saved before and INSERT
                ' otherwise, so a second Save rewrites the row instead of adding another.
                myCon = Nothing

                ' 2. Datenbankverbindung (wichtig, da sonst Exception)
                If use2ndCon Then _
                    CType(_man.MainDevice, GenericDevice).Use2ndConnection = True

                ' Where-Clause erstellen
                whereClause.AppendFormat("(Mandant={0}) AND (ProtokollID={1}) AND (ID={2})", _man.Id, Parent.ProtokollId, Id)

                ' UPDATE oder INSERT entscheiden?
                If CType(_man.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists("ID", Parent.GetTableName(), whereClause.ToString) Then
                    ' UPDATE

                    updateSql.AppendFormat(" UPDATE {0}", Parent.GetTableName)
                    ' Rewrites every non-key column. Numbers are formatted directly, strings go
                    ' through ToSqlString, and the same where clause limits the update to this
                    ' row.
                    updateSql.AppendFormat(" SET ImportID = {0}", Parent.ImportId)
                    updateSql.AppendFormat(", Schluessel = {0}", SqlStrings.ToSqlString(Key))
                    updateSql.AppendFormat(", Meldung = {0}", SqlStrings.ToSqlString(_meldung))
                    ' The TraceLevel is stored as its numeric value: Error 1, Warning 2, Info 3.
                    updateSql.AppendFormat(", Typ = {0}", CShort(_meldungsTyp))
                    updateSql.AppendFormat(", Quelle = {0}", SqlStrings.ToSqlString(_source))
                    updateSql.AppendFormat(" WHERE {0}", whereClause.ToString)

                    ' Ausfuehren
                    CType(_man.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(updateSql.ToString)
                Else
                    ' INSERT-Part vorbereiten
                    insertPartField.AppendFormat("Mandant, ProtokollID, ID", New Object(-1) {})
                    ' Key columns come from _man.Id, the parent's protocol id (which
                    ' UiProtokoll.Save sets beforehand) and the ID parsed from the collection key.
                    ' Example: item "#3" of protocol 15 starts its values with the Mandant id,
                    ' then 15, then 3.
                    insertPartValues.AppendFormat("{0}, {1}, {2}", _man.Id, Parent.ProtokollId, Id)
                    ' The empty argument array makes AppendFormat append the column list as
                    ' literal text.
                    insertPartField.AppendFormat(", ImportID, Schluessel, Meldung, Typ, Quelle", New Object(-1) {})
                    ' The value order must match the column list just above: ImportID, Schluessel,
                    ' Meldung, Typ, Quelle.
                    insertPartValues.AppendFormat(", {0}, {1}, {2}, {3}, {4}", Parent.ImportId, SqlStrings.ToSqlString(Key), SqlStrings.ToSqlString(_meldung), CShort(_meldungsTyp), SqlStrings.ToSqlString(_source))

                    ' Kompletten SQL-String zusammenbauen
                    updateSql.AppendFormat("INSERT INTO {0} ({1}) VALUES ({2})", Parent.GetTableName, insertPartField, insertPartValues)

                    ' Ausfuehren
                    CType(_man.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(updateSql.ToString)
                End If

                If use2ndCon Then _
                CType(_man.MainDevice, GenericDevice).Use2ndConnection = False

                ' Reached only after the statement ran. Database errors surface as exceptions, not
                ' as False.
                Return True
            Catch ex As Exception
                If use2ndCon Then _
                CType(_man.MainDevice, GenericDevice).Use2ndConnection = False
                Throw
            End Try
        End Function
    End Class

End Namespace
