' Loads a delimited text file or the first table of an Excel workbook and either returns its lines
' as a preview or inserts each data row into a destination table. Import and ImportPrewView pick
' the text or Excel path by file type. Both paths share the record counters, the import id, the
' import date and the Protokoll log, and pass each split row to Insert, which maps the values
' through the import definition's column list. A Message, when one is set, receives progress and a
' summary, and the Protokoll is flushed at the end of every run. The mandant, file, definition and
' table must be set by a parameter constructor or by Initialize before importing.
Imports System.IO
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports Renlarex.OfficeLine.Shared
Imports System.Text
Imports Renlarex.OfficeLine.Data

Namespace BusinessLogic
    Public Class FileImporter
        Implements IDisposable

#Region "members"

        Private _filename As String
        ''' <summary>
        ''' Stays 0 until the first real import or insert. After that it is reused for every later
        ''' run on this instance, so all rows imported by one instance share one ImportId.
        ''' </summary>
        Private _importId As Integer
        ''' <summary>
        ''' Set at the start of each run and set again for every row in Insert, so each inserted row
        ''' carries the time of its own insert.
        ''' </summary>
        Private _importDate As Date

        Private _man As Mandant

        ''' <summary>
        ''' Replaced by both parameter constructors and by Initialize; the parameterless constructor
        ''' keeps this empty definition until Initialize is called.
        ''' </summary>
        Private _importDef As UiImportDefinition = New UiImportDefinition
        Private _destinationTable As String
        Private _protokoll As Protokoll
        Private _message As Message

        Private _importedRecords As Integer
        Private _totalRecords As Integer

        Private _currentFileEncoding As System.Text.Encoding

        ''' <summary>
        ''' Cleared by Initialize and by the constructor that takes a definition name when the
        ''' destination is abaUIBelege.
        ''' </summary>
        Private _supportsConnId As Boolean = True

#End Region

#Region "constructors"

        ''' <summary>
        ''' Leaves mandant, file and table unset; Initialize must be called before Import or
        ''' ImportPrewView.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Builds and loads its own definition by name for the given program, where the other
        ''' constructor takes a definition that is already loaded.
        ''' </summary>
        Public Sub New(ByVal man As Mandant, ByVal file As String, ByVal programmId As UIEnum.SECURITY_APPS, ByVal importDefName As String, ByVal destinationTable As String)
            _man = man
            _filename = file
            _importDef = New UiImportDefinition
            _importDef.Initialize(_man, programmId, Nothing)
            _importDef.Load(importDefName)
            _destinationTable = destinationTable

            If _destinationTable = "abaUIBelege" Then
                _supportsConnId = False
            End If
        End Sub

        Public Sub New(ByVal man As Mandant, ByVal file As String, ByVal importDef As UiImportDefinition, ByVal destinationTable As String)
            Initialize(man, file, importDef, destinationTable)
        End Sub

#End Region

#Region "properties"

        ''' <summary>
        ''' Reading this property creates a Message. The import methods test the field rather than
        ''' the property, so progress and the summary box appear only once a Message has been
        ''' assigned or read here.
        ''' </summary>
        Public Property Message As Message
            Get
                If _message Is Nothing Then
                    _message = New Message
                End If
                Return _message
            End Get
            Set(ByVal value As Message)
                _message = value
            End Set
        End Property

        ''' <summary>
        ''' Created on first use with the current mandant. Import errors, conversion errors and the
        ''' Count methods all go through this one log.
        ''' </summary>
        Public Property Protokoll As Protokoll
            Get
                If _protokoll Is Nothing Then
                    _protokoll = New Protokoll(_man, True)
                End If
                Return _protokoll
            End Get
            Set(ByVal value As Protokoll)
                _protokoll = value
            End Set
        End Property

        Public ReadOnly Property TotalRecords As Integer
            Get
                Return _totalRecords
            End Get
        End Property

        Public ReadOnly Property ImportedRecords As Integer
            Get
                Return _importedRecords
            End Get
        End Property

        Public ReadOnly Property ImportId As Integer
            Get
                Return _importId
            End Get
        End Property

        Public ReadOnly Property ImportDefinition As UiImportDefinition
            Get
                Return _importDef
            End Get
        End Property

        Public Property Filename As String
            Get
                Return _filename
            End Get
            Set(ByVal value As String)
                _filename = value
            End Set
        End Property

        Public ReadOnly Property DestinationTable As String
            Get
                Return _destinationTable
            End Get
        End Property

        Public ReadOnly Property CurrentFileEncoding As System.Text.Encoding
            Get
                If _currentFileEncoding Is Nothing Then
                    ' Text imports overwrite this with the reader's encoding. Excel imports never
                    ' set it, so before any text import it reports Encoding.Default.
                    _currentFileEncoding = System.Text.Encoding.Default
                End If
                Return _currentFileEncoding
            End Get
        End Property

#End Region

#Region "methods"

        ''' <summary>
        ''' Must run before importing when the parameterless constructor was used; it keeps the
        ''' given definition object rather than loading one by name.
        ''' </summary>
        Public Sub Initialize(ByVal man As Mandant, ByVal file As String, ByVal importDef As UiImportDefinition, ByVal destinationTableName As String)
            _man = man
            _filename = file
            _importDef = importDef
            _destinationTable = destinationTableName

            If _destinationTable = "abaUIBelege" Then
                _supportsConnId = False
            End If
        End Sub

        ''' <summary>
        ''' Runs a full import with no record limit and no preview collection. Results are read
        ''' afterwards from ImportedRecords, TotalRecords and the Protokoll.
        ''' </summary>
        Public Sub Import()

            If UiBasicFunctions.IsExcelFile(_filename) Then

                ImportExcelFile(False, 0, Nothing)

            Else

                ImportTextFile(False, 0, Nothing)

            End If

        End Sub

        ''' <summary>
        ''' Returns up to maxRecords raw lines (0 means all) without touching the database. The
        ''' header line is not skipped, and ImportedRecords then counts the preview lines.
        ''' </summary>
        Public Function ImportPrewView(ByVal maxRecords As Integer) As UiStringCollection

            Dim col As UiStringCollection = New UiStringCollection

            If UiBasicFunctions.IsExcelFile(_filename) Then

                ImportExcelFile(True, maxRecords, col)

            Else

                ImportTextFile(True, maxRecords, col)

            End If

            Return col

        End Function

        Private Sub ImportTextFile(ByVal preview As Boolean, ByVal maxRecords As Integer, ByVal previewTextCol As UiStringCollection)

            Dim lineCount As Integer = 0

            _totalRecords = 0
            _importedRecords = 0
            _importDate = DateTime.Now

            Try

                ' Preview runs do not allocate an import id, so a preview followed by Import on
                ' the same instance still gets its id here.
                If Not preview Then
                    If _importId = 0 Then
                        _importId = belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(_man, _destinationTable, 1)
                    End If
                End If

                ' Reads the whole file once only to count lines for the progress meter; the count
                ' includes any header line.
                _totalRecords = File.ReadAllLines(_filename).Length

                If Not _message Is Nothing Then
                    Message.DoMeterInit(My.Resources.Datei_wird_importiert, TotalRecords)
                End If

                Using sr As StreamReader = New StreamReader(_filename)

                    'Important: after Reader created
                    _currentFileEncoding = sr.CurrentEncoding

                    ' Peek returns -1 at the end of the stream, so the loop stops after the last
                    ' line, including a last line with no trailing line break.
                    While sr.Peek() >= 0

                        lineCount = lineCount + 1
                        If Not Me._message Is Nothing Then Me._message.DoMeterUpdate()

                        Dim line As String = sr.ReadLine()

                        If preview Then
                            Dim item As UiStringCollectionItem = New UiStringCollectionItem
                            item.Item = line
                            previewTextCol.Add(item)
                            _importedRecords = ImportedRecords + 1
                        Else
                            ' lineCount still counts the skipped header, so with column titles the
                            ' first data row is inserted with ID 2.
                            If _importDef.HasColumnTitles AndAlso lineCount = 1 Then
                                Continue While
                            End If
                            Dim Columns As String() = Renlarex.Core.Tools.Expression.Disassemble(line, _importDef.ColumnSeparator, _importDef.TextSeparator)
                            ' Insert returns False when the SQL insert fails; the row is logged
                            ' and the loop moves on. Exceptions thrown earlier inside Insert leave
                            ' the loop and end the whole run in the Catch below.
                            If Insert(Columns, lineCount) Then
                                _importedRecords = ImportedRecords + 1
                            End If
                        End If

                        ' With maxRecords 10 the loop exits right after the tenth line; 0 or a
                        ' negative value reads to the end.
                        If maxRecords > 0 Then If Not lineCount < maxRecords Then Exit While

                    End While

                End Using

            Catch ex As Exception

                ' Any exception ends the run: rows inserted before it stay in the table and the
                ' counters keep their values for the summary.
                Me.Protokoll.AddError(_filename, String.Format("Zeile {0}", TotalRecords), ex)

            Finally

                ' Runs on success and on error, so the meter is always removed and the log is
                ' always written even after a failed run.
                If Not _message Is Nothing Then
                    Message.DoMeterRemove()
                    Message.DoMessageBoxText(String.Format(My.Resources.X0__von__X1__Zeilen_importiert, ImportedRecords, TotalRecords))
                End If
                Protokoll.Flush()

            End Try

        End Sub

        Private Sub ImportExcelFile(ByVal preview As Boolean, ByVal maxRecords As Integer, ByVal previewTextCol As UiStringCollection)

            Dim lineCount As Integer = 0
            Dim dataSet As DataSet
            Dim dt As DataTable = Nothing

            _totalRecords = 0
            _importedRecords = 0
            _importDate = DateTime.Now

            Try

                If Not preview Then
                    If _importId = 0 Then
                        _importId = belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(_man, _destinationTable, 1)
                    End If
                End If

                Dim connectionString As OleDb.OleDbConnectionStringBuilder
                ' The extension test ignores case, so ".XLS" takes the first branch; every other
                ' extension, such as .xlsx, takes the second.
                If String.Equals(IO.Path.GetExtension(_filename), ".xls", StringComparison.InvariantCultureIgnoreCase) Then
                    connectionString = ExcelHelper.ExcelHelper.CreateXlConnString2(False, _filename)
                Else
                    connectionString = ExcelHelper.ExcelHelper.CreateXlConnString2(True, _filename)
                End If

                dataSet = ExcelHelper.ExcelReaderWriter.ImportFromExcel(connectionString.ConnectionString, _filename)

                ' Only the first table of the returned set is used; any further sheets are
                ' ignored.
                If (dataSet.Tables.Count > 0) Then
                    dt = dataSet.Tables(0)
                End If
                If dt Is Nothing Then
                    ' Thrown inside this method's own Try, so it ends up as a Protokoll error
                    ' rather than reaching the caller.
                    Throw New OfficeLineException(25020, "Es konnte keine Tabelle geöffnet werden.")
                End If

                _totalRecords = dt.Rows.Count

                If Not _message Is Nothing Then
                    Message.DoMeterInit(My.Resources.Datei_wird_importiert, TotalRecords)
                End If

                Dim columnsCount As Integer = dt.Columns.Count
                Dim rowsCount As Integer = dt.Rows.Count

                ' Checked after the meter is set up, so an empty sheet still shows a meter of 0
                ' before the run ends with a logged error.
                If rowsCount <= 0 Then
                    Throw New OfficeLineException(25020, "Es konnten keine Daten ermittelt werden.")
                End If

                For Each dr As DataRow In dt.Rows

                    lineCount = lineCount + 1
                    If Not _message Is Nothing Then _message.DoMeterUpdate()

                    Dim line As String
                    Try

                        ' Each row is rebuilt as one text line with the definition's separators,
                        ' so the Excel path feeds the same splitting and Insert logic as the text
                        ' path.
                        line = ExcelHelper.ExcelReaderWriter.ReadRowDataAsSeparatedText(dt, dr, columnsCount, CChar(_importDef.ColumnSeparator), CChar(_importDef.TextSeparator))

                    Catch eReadRow As Exception

                        ' Rethrows the read error unchanged to the outer Catch, which logs it and
                        ' stops the run.
                        Throw

                    End Try

                    If preview Then

                        Dim item As UiStringCollectionItem = New UiStringCollectionItem
                        item.Item = line
                        previewTextCol.Add(item)
                        _importedRecords = ImportedRecords + 1

                    Else

                        ' Same header skip as the text path; the header row still counts toward
                        ' lineCount and the record limit.
                        If _importDef.HasColumnTitles AndAlso lineCount = 1 Then Continue For
                        Dim Columns As String() = Renlarex.Core.Tools.Expression.Disassemble(line, _importDef.ColumnSeparator, _importDef.TextSeparator)
                        If Insert(Columns, lineCount) Then _importedRecords = ImportedRecords + 1

                    End If

                    ' The limit counts rows read, not rows inserted, so in a real import the
                    ' skipped header and failed rows count toward it too.
                    If maxRecords > 0 Then If Not lineCount < maxRecords Then Exit For

                Next

            Catch ex As Exception

                Me.Protokoll.AddError(_filename, String.Format("Zeile {0}", TotalRecords), ex)

            Finally

                If Not _message Is Nothing Then
                    Message.DoMeterRemove()
                    Message.DoMessageBoxText(String.Format(My.Resources.X0__von__X1__Zeilen_importiert, ImportedRecords, TotalRecords))
                End If
                Protokoll.Flush()

            End Try

        End Sub

        ''' <summary>
        ''' Builds one INSERT for a single row: fixed columns first, then one column per definition
        ''' entry. Table and column names go into the SQL text as they stand, while every value is
        ''' passed as a command parameter. Returns True only when the statement runs.
        ''' </summary>
        Private Function Insert(ByVal columns As String(), ByVal id As Integer) As Boolean

            Dim sb As New Text.StringBuilder
            Dim sbFields As New StringBuilder
            Dim sbValues As New StringBuilder

            ' Also allocates the id here, so Insert does not depend on which import method called
            ' it.
            If _importId = 0 Then
                _importId = belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(_man, _destinationTable, 1)
            End If

            _importDate = DateTime.Now
            sb.AppendFormat("INSERT INTO {0} ", _destinationTable)
            Dim com As IGenericCommand = _man.MainDevice.GenericConnection.CreateCommand(GenericCommandType.Text, "", False)

            sbFields.Append("Mandant")
            sbValues.Append("@Mandant")
            com.AppendInParameter("Mandant", GetType(Short), _man.Id)

            sbFields.Append(", ImportId")
            sbValues.Append(", @ImportId")
            com.AppendInParameter("ImportId", GetType(Integer), _importId)

            sbFields.Append(", ID")
            sbValues.Append(", @ID")
            com.AppendInParameter("ID", GetType(Integer), id)

            ' Destinations flagged as not supporting ConnID get no ConnID column at all.
            If _supportsConnId Then

                sbFields.Append(", ConnID")
                sbValues.Append(", @ConnID")
                com.AppendInParameter("ConnID", GetType(Integer), _man.MultiUserServiceMain.ConnectionId)

            End If

            sbFields.Append(", ImportDateiName")
            sbValues.Append(", @ImportDateiName")
            com.AppendInParameter("ImportDateiName", GetType(String), _filename)

            sbFields.Append(", ImportDatum")
            sbValues.Append(", @ImportDatum")
            com.AppendInParameter("ImportDatum", GetType(DateTime), _importDate)

            ' The definition name is written only for the pallet and document programs.
            If ImportDefinition.ProgrammId = UIEnum.SECURITY_APPS.SECURITY_APP_UI_PALETTEN OrElse ImportDefinition.ProgrammId = UIEnum.SECURITY_APPS.SECURITY_APP_UI_BELEGE Then
                sbFields.Append(", Importdefinition")
                sbValues.Append(", @Importdefinition")
                com.AppendInParameter("Importdefinition", GetType(String), ImportDefinition.DefinitionName)
            End If

            'eine Spalte fehlt, aber der Rest wird importiert. Entsprechende Fehlermeldung geben
            Dim defCount As Short = _importDef.SpaltenCollection.Select(Of Short)(Function(c) c.Index).Max
            ' The highest column index in the definition is compared with the number of split
            ' values. With a highest index of 5, three values give 4 > 3 and throw, while four
            ' values pass the check. If the definition has no columns, Max throws instead. Either
            ' exception leaves Insert and ends the whole import, not just this row.
            If (defCount - 1) > columns.Length Then
                Throw New OfficeLineException(25020, String.Format("Line: {0} Es sind {1} Spalten defininiert aber nur {2} Werte in der Importzeile.", id, defCount, columns.Length))
            End If

            ' Column indexes are 1-based: Index 3 reads columns(2), the third value on the line.
            For Each spalte As UiImportDefinitionSpalte In _importDef.SpaltenCollection

                If ignoreField(spalte) Then
                    Continue For
                End If

                Select Case spalte.Type

                    Case UIEnum.VisualBasicType.Boolean

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)

                        ' Blank or whitespace-only text becomes NULL; any other text goes through
                        ' ConversionHelper.ToBoolean.
                        If String.IsNullOrWhiteSpace(columns(spalte.Index - 1)) Then
                            com.AppendInParameter(spalte.Name, GetType(Boolean), System.DBNull.Value)
                        Else
                            com.AppendInParameter(spalte.Name, GetType(Boolean), ConversionHelper.ToBoolean(columns(spalte.Index - 1)))
                        End If

                    Case UIEnum.VisualBasicType.Currency

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)

                        ' No blank check here; the definition's decimal sign is passed to
                        ' ConvertToDecimal.
                        com.AppendInParameter(spalte.Name, GetType(Decimal), UiBasicFunctions.ConvertToDecimal(columns(spalte.Index - 1), _importDef.DecimalSign))

                    Case UIEnum.VisualBasicType.Date

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)

                        If String.IsNullOrWhiteSpace(columns(spalte.Index - 1)) Then
                            com.AppendInParameter(spalte.Name, GetType(DateTime), System.DBNull.Value)
                        Else
                            Dim val As DateTime
                            ' DateTime.TryParse uses the current culture. Text that does not parse
                            ' is stored as NULL and logged, and the row is still inserted.
                            If DateTime.TryParse(columns(spalte.Index - 1), val) Then
                                com.AppendInParameter(spalte.Name, GetType(DateTime), val)
                            Else
                                com.AppendInParameter(spalte.Name, GetType(DateTime), System.DBNull.Value)
                                Me.Protokoll.AddError(_filename, String.Format("Line: {0}", id), String.Format("Spalte '{0}' Wert '{1}' in '{2}' konvertieren fehlgeschlagen.", spalte.Name, columns(spalte.Index - 1), "DateTime"))
                            End If
                        End If

                    Case UIEnum.VisualBasicType.Decimal

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)
                        com.AppendInParameter(spalte.Name, GetType(Decimal), UiBasicFunctions.ConvertToDecimal(columns(spalte.Index - 1), _importDef.DecimalSign))

                    Case UIEnum.VisualBasicType.Double

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)
                        com.AppendInParameter(spalte.Name, GetType(Decimal), UiBasicFunctions.ConvertToDouble(columns(spalte.Index - 1), _importDef.DecimalSign))

                    Case UIEnum.VisualBasicType.Integer

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)

                        If String.IsNullOrWhiteSpace(columns(spalte.Index - 1)) Then
                            com.AppendInParameter(spalte.Name, GetType(Int16), System.DBNull.Value)
                        Else
                            Dim Int16Val As Short
                            ' Int16 only holds -32768 to 32767, so "40000" fails here, stores 0
                            ' and is logged while the row is still inserted.
                            If Int16.TryParse(columns(spalte.Index - 1), Int16Val) Then
                                com.AppendInParameter(spalte.Name, GetType(Int16), Int16Val)
                            Else
                                com.AppendInParameter(spalte.Name, GetType(Integer), 0)
                                Me.Protokoll.AddError(_filename, String.Format("Line: {0}", id), String.Format("Spalte '{0}' Wert '{1}' in '{2}' konvertieren fehlgeschlagen.", spalte.Name, columns(spalte.Index - 1), "Int16"))
                            End If
                        End If

                    Case UIEnum.VisualBasicType.Long

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)

                        If String.IsNullOrWhiteSpace(columns(spalte.Index - 1)) Then
                            com.AppendInParameter(spalte.Name, GetType(Int32), System.DBNull.Value)
                        Else
                            Dim Int32Val As Integer
                            Dim Int64Val As Long
                            ' Tries Int32 first, then Int64: "3000000000" is too large for Int32
                            ' and is passed as Int64. Text that neither type accepts stores 0 and
                            ' is logged.
                            If Int32.TryParse(columns(spalte.Index - 1), Int32Val) Then
                                com.AppendInParameter(spalte.Name, GetType(Int32), Int32Val)
                            ElseIf Int64.TryParse(columns(spalte.Index - 1), Int64Val) Then
                                com.AppendInParameter(spalte.Name, GetType(Int64), Int64Val)
                            Else
                                com.AppendInParameter(spalte.Name, GetType(Integer), 0)
                                Me.Protokoll.AddError(_filename, String.Format("Line: {0}", id), String.Format("Spalte '{0}' Wert '{1}' in '{2}' konvertieren fehlgeschlagen.", spalte.Name, columns(spalte.Index - 1), "Int32/Int64"))
                            End If
                        End If

                    Case UIEnum.VisualBasicType.Single

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)
                        com.AppendInParameter(spalte.Name, GetType(Decimal), UiBasicFunctions.ConvertToDouble(columns(spalte.Index - 1), _importDef.DecimalSign))

                    Case UIEnum.VisualBasicType.String

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)
                        ' Text is passed exactly as split, so an empty field is stored as an empty
                        ' string, not NULL.
                        com.AppendInParameter(spalte.Name, GetType(String), columns(spalte.Index - 1))

                    Case Else

                        sbFields.AppendFormat(", {0}", spalte.Name)
                        sbValues.AppendFormat(", @{0}", spalte.Name)
                        ' Any type not listed above is treated like a string column.
                        com.AppendInParameter(spalte.Name, GetType(String), columns(spalte.Index - 1))

                End Select

            Next

#If DEBUG Then
            ' Printed before the field and value lists are appended, so only the INSERT INTO
            ' prefix appears in the debug output.
            Debug.Print(sb.ToString)
#End If

            sb.AppendFormat("({0}) VALUES ({1})", sbFields.ToString, sbValues.ToString)
            com.CommandText = sb.ToString

            Try
                ' An SQL failure is logged with the line number and reported as False, so the
                ' caller keeps importing the next rows.
                com.ExecuteNonQuery()
                Return True
            Catch eSql As Exception
                Me.Protokoll.AddError(_filename, String.Format("Line: {0}", id), eSql)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Reading Protokoll creates an empty log if none exists yet, so these counts return 0
        ''' before any run.
        ''' </summary>
        Public Function CountProtokollInfos() As Integer

            Dim items = Me.Protokoll.Items()
            Return items.Where(Function(p) p.Severity = TraceLevel.Info).Count

        End Function

        Public Function CountProtokollWarnings() As Integer

            Dim items = Me.Protokoll.Items()
            Return items.Where(Function(p) p.Severity = TraceLevel.Warning).Count

        End Function

        Public Function CountProtokollErrors() As Integer

            Dim items = Me.Protokoll.Items()
            Return items.Where(Function(p) p.Severity = TraceLevel.Error).Count

        End Function

        ''' <summary>
        ''' With a definition, a missing import id is taken from GetNewImportId and stored. A later
        ''' Import on this instance then reuses that id instead of allocating one.
        ''' </summary>
        Public Function ProtokollToUiProtokoll() As UiProtokoll

            If _importDef Is Nothing Then
                Return UiBasicFunctions.ProtokollToUiProtokoll(_man, Me.Protokoll, UIEnum.SECURITY_APPS.SECURITY_APP_UNKNOWN, Me.ImportId, False)
            Else
                If Not _importId > 0 Then
                    _importId = UiBasicFunctions.GetNewImportId(_man, _importDef.ProgrammId)
                End If
                Return UiBasicFunctions.ProtokollToUiProtokoll(_man, Me.Protokoll, _importDef.ProgrammId, Me.ImportId, False)
            End If

        End Function

        ''' <summary>
        ''' "*" marks a column that is not imported; Mandant is skipped because Insert always writes
        ''' it from the current mandant.
        ''' </summary>
        Private Function ignoreField(ByVal field As UiImportDefinitionSpalte) As Boolean

            If field.Name = "*" Then Return True
            'wird automatisch gefüllt
            If field.Name = "Mandant" Then Return True

            Return False

        End Function

#End Region

#Region "IDisposable "

        Private _disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)

            ' A second call does nothing. The log is flushed before the reference is dropped so
            ' that no entries are lost.
            If Not Me._disposedValue Then
                If disposing Then
                    Me._importDef = Nothing
                    Me._message = Nothing
                    Me._man = Nothing
                    If Not Me._protokoll Is Nothing Then
                        Me._protokoll.Flush()
                        Me._protokoll = Nothing
                    End If
                End If
            End If
            ' Set even when disposing is False, so later calls skip the cleanup.
            Me._disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            ' Tells the runtime that no finalizer run is needed once cleanup has been done here.
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#End Region

    End Class
End Namespace
