' Base class for print add-ins that stage document data in a DAO database before printing. A
' subclass is built with a Mandant and an open target Database. The shared helpers read and write
' print tables filtered by the Mandant's multi-user connection id, so rows of different
' connections can share a table and still stay apart. PrintTableExists and PrintTableFieldExists
' gather missing names into comma-separated lists, which ClearMissingTablesAndFields resets.
' Dispose drops both references, after which Mandant and DbTarget throw.
Imports DAO

Namespace PrintAddIn
    ''' <summary>
    ''' Template pattern defining a common interface for all Print Add-Ins.
    ''' </summary>
    Public MustInherit Class PrintAddInBase
        Implements IDisposable

#Region " Private Members "
        ''' <summary>
        ''' Both references come from the constructor and are set to Nothing by Dispose; nothing in
        ''' this class opens or closes the database itself.
        ''' </summary>
        Private _man As Renlarex.OfficeLine.Engine.Mandant
        Private _dbTarget As Database

        ''' <summary>
        ''' Set to False at construction and whenever a table or field check fails; nothing in this
        ''' class sets it to True.
        ''' </summary>
        Private _tablesValidated As Boolean
        ''' <summary>
        ''' Comma-separated lists of missing names. They are recreated on demand wherever they are
        ''' read or appended, so a Nothing builder does not cause a failure.
        ''' </summary>
        Private _missingTables As Text.StringBuilder
        Private _missingFields As Text.StringBuilder

        Private _disposed As Boolean = False
#End Region

#Region " Properties "
        Public MustOverride Property TablesValidated() As Boolean

        Public MustOverride Function ValidateTables() As Boolean

        Public MustOverride Sub ClearAllPrintTableData()

        ''' <summary>
        ''' Mandant for processing
        ''' </summary>
        Public ReadOnly Property Mandant() As Renlarex.OfficeLine.Engine.Mandant
            Get
                ' The guard makes any use after Dispose fail with an exception instead of
                ' returning the cleared Nothing.
                If _disposed Then Throw New ObjectDisposedException("Mandant")

                Return _man
            End Get
        End Property

        ''' <summary>
        ''' Database connection
        ''' </summary>
        Public ReadOnly Property DbTarget() As Database
            Get
                If _disposed Then Throw New ObjectDisposedException("DbTarget")

                Return _dbTarget
            End Get
        End Property

        ''' <summary>
        ''' Provides a list of required print tables not found in the target database.
        ''' </summary>
        Public ReadOnly Property MissingPrintTables() As String
            Get
                If _missingTables Is Nothing Then _missingTables = New System.Text.StringBuilder

                Return _missingTables.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Provides a list of required print table fields not found in the target database.
        ''' </summary>
        Public ReadOnly Property MissingPrintTableFields() As String
            Get
                If _missingFields Is Nothing Then _missingFields = New Text.StringBuilder

                Return _missingFields.ToString
            End Get
        End Property
#End Region

#Region " Constructors "
        Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal dbTarget As Database)
            Initialize(man, dbTarget)
        End Sub
#End Region

        Private Sub Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal dbTarget As Database)
            Me._man = man
            Me._dbTarget = dbTarget

            ' Starting with empty builders means a new instance reports no missing tables or
            ' fields until a check runs.
            Me._missingTables = New Text.StringBuilder
            Me._missingFields = New Text.StringBuilder

            Me._tablesValidated = False
        End Sub

#Region " Table Functions "
        ''' <summary>
        ''' Resets the lists of missing tables and fields.
        ''' </summary>
        Public Sub ClearMissingTablesAndFields()
            _missingFields = New Text.StringBuilder
            _missingTables = New Text.StringBuilder
        End Sub

        ''' <summary>
        ''' Validates the presence of every table name provided in the table list.
        ''' Updates the MissingPrintTables list for each missing table.
        ''' </summary>
        Public Function PrintTableExists(ByVal tableName As String) As Boolean
            ' An empty name is rejected with ArgumentNullException, just like Nothing.
            If String.IsNullOrEmpty(tableName) Then Throw New ArgumentNullException("tableName")

            If _missingTables Is Nothing Then _missingTables = New Text.StringBuilder

            Try
                ' The lookup only tests whether the table is present. The TableDefs indexer throws
                ' when the name is unknown, and the catch records the name instead of passing the
                ' error on.
                Dim td As TableDef = _dbTarget.TableDefs(tableName)
            Catch
                ' The separator goes only before the second and later names, so the list reads 'A'
                ' and then 'A, B'.
                If _missingTables.Length > 0 Then _missingTables.Append(", ")
                _missingTables.Append(tableName)
            End Try

            ' The result depends on the whole accumulated list, not only this table. After one
            ' miss, later calls return False even for tables that exist, until
            ' ClearMissingTablesAndFields is called.
            If Not String.IsNullOrEmpty(MissingPrintTables.ToString) Then
                _tablesValidated = False
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Validates the presence of the given table and field. Updates the MissingPrintTableFields if nescessary.
        ''' </summary>
        Public Function PrintTableFieldExists(ByVal tableName As String, ByVal fieldName As String) As Boolean
            If String.IsNullOrEmpty(tableName) Then Throw New ArgumentNullException("tableName")
            If String.IsNullOrEmpty(fieldName) Then Throw New ArgumentNullException("fieldName")

            If _missingFields Is Nothing Then _missingFields = New Text.StringBuilder

            Dim td As TableDef
            Dim tf As Field = Nothing
            Try
                ' A missing table and a missing field both end in the catch, so either case is
                ' recorded as 'table.field', for example 'tblPrintMain.ConnId'.
                td = _dbTarget.TableDefs(tableName)
                tf = td.Fields(fieldName)
            Catch
                ' lets not throw exceptions when looking only for optional fields
                If _missingFields.Length > 0 Then _missingFields.Append(", ")
                _missingFields.Append(String.Format("{0}.{1}", tableName, fieldName))
            End Try

            ' As with tables, any earlier recorded field makes this return False, whatever the
            ' outcome for this field.
            If Not String.IsNullOrEmpty(MissingPrintTableFields.ToString) Then
                _tablesValidated = False
                Return False
            Else
                Return True
            End If
        End Function
#End Region

#Region " Base Functions "
        Public Function PrintByPrintAddIn(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As Boolean
            ' The stored setting is converted to Int16 and cast to DruckModusAbf. PrintRv and
            ' PrintRvb each accept only one Erfassungsart value. Any other setting or document
            ' falls through to the final False.
            Select Case CType(Renlarex.Core.Tools.ConversionHelper.ToInt16(man.PropertyManager.GetValue(40029)), Integration.abaEnum.DruckModusAbf)
                Case Integration.abaEnum.DruckModusAbf.PrintOff
                    Return False

                Case Integration.abaEnum.DruckModusAbf.PrintRv
                    If (beleg.Erfassungsart = 4100) Then
                        Return True
                    End If

                Case Integration.abaEnum.DruckModusAbf.PrintRvb
                    If (beleg.Erfassungsart = 4000) Then
                        Return True
                    End If

                Case Integration.abaEnum.DruckModusAbf.PrintBoth
                    Return True

            End Select

            Return False
        End Function

        ''' <summary>
        ''' Deletes record for current connection.
        ''' </summary>
        Public Sub ClearPrintTableData(ByVal tableName As String)
            If String.IsNullOrEmpty(tableName) Then Throw New ArgumentNullException("tableName")

            Try
                ' Only rows of the current connection are removed, so staged print data of other
                ' connections in the same table is kept.
                Dim filter As String = String.Format(" WHERE ConnID={0}", _man.MultiUserServiceMain.ConnectionId)

                _dbTarget.Execute(String.Format("DELETE FROM {0} {1}", tableName, filter))

            Catch ex As Exception
                ' The rethrow keeps the original exception, so the caller sees the failed delete
                ' unchanged.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Returns the next available index
        ''' </summary>
        Public Function GetNextPrintMainIndex() As Integer
            Return GetNextPrintIndex("tblPrintMain", "ID")
        End Function

        ''' <summary>
        ''' Returns one more than the highest value of the column among this connection's rows. With
        ''' a maximum of 7 the result is 8. When no row comes back the result stays 0 and becomes 1.
        ''' </summary>
        Public Function GetNextPrintIndex(ByVal tableName As String, ByVal columnName As String) As Integer
            Dim sb As String
            Dim rs As Recordset
            Dim result As Integer = 0

            sb = String.Format("SELECT MAX({0}) AS MaxID FROM {1} WHERE ConnId = {2}", _
                                columnName, tableName, _man.MultiUserServiceMain.ConnectionId)
            rs = _dbTarget.OpenRecordset(sb)

            If Not (rs.BOF Or rs.EOF) Then
                result = Renlarex.Core.Tools.ConversionHelper.ToInt32(rs.Fields("MaxID").Value)
            End If
            result += 1
            rs.Close()

            Return result
        End Function

        ''' <summary>
        ''' Unlike GetNextPrintIndex, this returns the highest existing ID of tblPrintMain without
        ''' adding one. A printPosType of 0 or below drops the type filter.
        ''' </summary>
        Public Function GetMaxPrintIndex(ByVal printPosType As Integer) As Integer
            Dim sb As New Text.StringBuilder
            Dim rs As Recordset
            Dim result As Integer = 0

            sb.AppendFormat("SELECT MAX({0}) AS MaxID FROM {1} WHERE ConnId = {2}", _
                                "ID", "tblPrintMain", _man.MultiUserServiceMain.ConnectionId)
            If printPosType > 0 Then
                sb.AppendFormat(" AND PrintPosType = {0}", printPosType)
            End If

            rs = _dbTarget.OpenRecordset(sb.ToString)

            If Not (rs.BOF Or rs.EOF) Then
                result = Renlarex.Core.Tools.ConversionHelper.ToInt32(rs.Fields("MaxID").Value)
            End If
            rs.Close()

            Return result
        End Function

        ''' <summary>
        ''' Checks whether a record exists in the given table using the provided filter
        ''' </summary>
        Public Function RowExists(ByVal tableName As String, ByVal clause As String) As Boolean
            ' Das MandantKz Feld in den Tabellen nicht mehr für Filter verwendet!
            Dim sb As String
            Dim rs As Recordset
            Dim result As Boolean = False

            ' The clause text is placed directly after 'ConnId =', so the caller supplies the
            ' comparison value and any further conditions as SQL.
            sb = String.Format("SELECT 1 FROM {0} WHERE ConnId = {1}", tableName, clause)
            rs = _dbTarget.OpenRecordset(sb)

            ' Only whether a row exists matters; the selected constant is never read.
            If Not (rs.BOF Or rs.EOF) Then result = True
            rs.Close()

            Return result
        End Function
#End Region

#Region " IDisposable Support "
        ''' <summary>
        ''' Dispose method of the IDispose interface
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' "Real" Dispose method called by the Finalize routine, GC or programmer.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Repeated calls return at once, so a second Dispose does nothing.
            If Me._disposed Then Exit Sub

            ' Only the references are cleared. The database and the Mandant are not closed here,
            ' so whoever supplied them stays responsible for them.
            If disposing Then
                If Not Me._dbTarget Is Nothing Then
                    Me._dbTarget = Nothing
                End If

                If Not Me._man Is Nothing Then
                    Me._man = Nothing
                End If
            End If

            Me._disposed = True
        End Sub

#End Region
    End Class
End Namespace
