' Holds one import definition: its separators, decimal sign, encoding flags, format, MDE document
' types and option string, plus a keyed list of column definitions. Initialize must run first,
' because it supplies the Mandant, program id and error sink that every later call uses and
' creates an empty column list. Load fills the settings from one provider reader, then rebuilds
' the column list from a second reader and stamps each column with the decimal sign's character
' code. Save, SaveColumn and DeleteColumns check that the name and program id are set and then
' hand the object to the data provider. PrepareUserDefinedFields takes a write lock on an import
' table, compares the definition's USER_ columns with the table schema, and issues ALTER TABLE
' statements to drop and add columns until the types match.
#Region " Imports "

Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.UIEnum
Imports belnetor.OfficeLine.Wawi.UI.Basic.UIEnum
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Schema
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared


#End Region

Namespace BusinessLogic

    ''' <summary>
    ''' Klasse, um eine Importdefinition zu laden, zu bearbeiten und zu speichern
    ''' </summary>
    Public Class UiImportDefinition

#Region " Declarations "

        ''' <summary>
        ''' Set by Initialize and passed to every data-provider and database call; Dispose sets it
        ''' back to Nothing.
        ''' </summary>
        Private _man As Mandant
        ''' <summary>
        ''' Error sink used by Save, SaveColumn and PrepareUserDefinedFields. Save and SaveColumn
        ''' read this field directly, so once Dispose has cleared it they rethrow instead of
        ''' logging.
        ''' </summary>
        Private _errors As ApplicationStateInfo

        ''' <summary>
        ''' Assigned only in Initialize, so the checks in Save, SaveColumn and DeleteColumns always
        ''' see the value given there.
        ''' </summary>
        Private _programmId As SECURITY_APPS

        Private _definitionName As String
        ''' <summary>
        ''' Separators are stored as character codes; ColumnSeparator and TextSeparator convert
        ''' them, e.g. ";" is stored as 59.
        ''' </summary>
        Private _columnSeparatorCode As Int16
        Private _textSeparatorCode As Int16
        ''' <summary>
        ''' Kept as a string here, but each loaded column receives it as a character code.
        ''' </summary>
        Private _decimalSign As String
        Private _oem2Ansi As Boolean
        Private _utf8ToAnsi As Boolean
        Private _hasColumnTitles As Boolean
        Private _format As Int16
        Private _mdeBelegArtPositive As String
        Private _mdeBelegArtNegative As String
        Private _mdeBelegArtUmbuchung As String
        ''' <summary>
        ''' Parameter string edited by SetOptionValue and read by GetOptionValue; the Options
        ''' property maps Nothing to an empty string.
        ''' </summary>
        Private _options As String
        ''' <summary>
        ''' Replaced by a new instance on every successful Load, so references to the old collection
        ''' stop reflecting the definition.
        ''' </summary>
        Private _spaltenCollection As UiImportDefinitionSpaltenCollection

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Initialisierung
        ''' </summary>
        Public Sub Initialize(ByVal man As Mandant, ByVal myProgrammId As SECURITY_APPS, ByVal myErrors As ApplicationStateInfo)
            If man Is Nothing Then Throw New ArgumentNullException("man")
            ' Only a Mandant and a program id are required; a missing error sink is tolerated
            ' below.
            If Renlarex.Core.Tools.Info.IsNullOrEmpty(myProgrammId) Then Throw New ArgumentNullException("myProgrammId")

            _man = man
            _programmId = myProgrammId
            _errors = myErrors
            ' Lets callers pass Nothing; errors logged later are then reachable only through the
            ' Errors property.
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            ' Gives SpaltenCollection a usable empty list before Load is called.
            _spaltenCollection = New UiImportDefinitionSpaltenCollection
        End Sub

        ''' <summary>
        ''' Freigabe von Ressourcen etc.
        ''' </summary>
        Public Sub Dispose()
            ' Drops the references and empties the collections. Afterwards SpaltenCollection
            ' returns Nothing, while ProgrammId keeps its value.
            _man = Nothing
            If _spaltenCollection IsNot Nothing Then
                _spaltenCollection.Clear()
                _spaltenCollection = Nothing
            End If
            If _errors IsNot Nothing Then
                ' Clears the entries before releasing the reference. If the caller passed its own
                ' ApplicationStateInfo to Initialize, that same instance is emptied too.
                _errors.Clear()
                _errors = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Liefert ApplicationStateInfo
        ''' </summary>
        Public ReadOnly Property Errors() As ApplicationStateInfo
            Get
                ' Recreates the sink on demand, e.g. after Dispose, so this property never returns
                ' Nothing.
                If _errors Is Nothing Then _errors = New ApplicationStateInfo
                Return _errors
            End Get
        End Property

#Region " Properties "

        Public ReadOnly Property ProgrammId() As SECURITY_APPS
            Get
                Return _programmId
            End Get
        End Property


        Public Property DefinitionName() As String
            Get
                Return _definitionName
            End Get
            Set(ByVal Value As String)
                _definitionName = Value
            End Set
        End Property

        Public Property ColumnSeparatorCode() As Int16
            Get
                Return _columnSeparatorCode
            End Get
            Set(ByVal Value As Int16)
                _columnSeparatorCode = Value
            End Set
        End Property

        Public Property ColumnSeparator() As String
            Get
                ' Chr maps the stored code back to one character; a code of 0 yields a
                ' one-character null string, not an empty string.
                ColumnSeparator = Chr(_columnSeparatorCode)
            End Get
            Set(ByVal Value As String)
                ' Asc uses only the first character, so "ab" stores 97; an empty or Nothing value
                ' makes Asc throw.
                _columnSeparatorCode = Asc(Value)
            End Set
        End Property

        Public Property TextSeparatorCode() As Int16
            Get
                Return _textSeparatorCode
            End Get
            Set(ByVal Value As Int16)
                _textSeparatorCode = Value
            End Set
        End Property

        Public Property TextSeparator() As String
            Get
                ' Same code-to-character mapping as ColumnSeparator, backed by _textSeparatorCode.
                TextSeparator = Chr(_textSeparatorCode)
            End Get
            Set(ByVal Value As String)
                _textSeparatorCode = Asc(Value)
            End Set
        End Property

        Public Property DecimalSign() As String
            Get
                Return _decimalSign
            End Get
            Set(ByVal Value As String)
                ' The value is trimmed first, so " , " is stored as ",". Nothing and blank trim to
                ' length 0 and, like any longer value, raise error 25020 through the VB Err
                ' object.
                Value = Trim(Value)
                If Len(Value) <> 1 Then Err.Raise(25020, , "Dezimaltrennzeichen nicht zulässig.")
                _decimalSign = Value
            End Set
        End Property

        Public Property HasColumnTitles() As Boolean
            Get
                Return _hasColumnTitles
            End Get
            Set(ByVal Value As Boolean)
                _hasColumnTitles = Value
            End Set
        End Property

        Public Property Oem2Ansi() As Boolean
            Get
                Return _oem2Ansi
            End Get
            Set(ByVal Value As Boolean)
                _oem2Ansi = Value
            End Set
        End Property

        Public Property Utf8ToAnsi() As Boolean
            Get
                Return _utf8ToAnsi
            End Get
            Set(ByVal Value As Boolean)
                _utf8ToAnsi = Value
            End Set
        End Property

        Public Property Format() As Int16
            Get
                Return _format
            End Get
            Set(ByVal Value As Int16)
                _format = Value
            End Set
        End Property

        Public Property MdeBelegartPositive() As String
            Get
                Return _mdeBelegArtPositive
            End Get
            Set(ByVal Value As String)
                _mdeBelegArtPositive = Value
            End Set
        End Property

        Public Property MdeBelegartNegative() As String
            Get
                Return _mdeBelegArtNegative
            End Get
            Set(ByVal Value As String)
                _mdeBelegArtNegative = Value
            End Set
        End Property

        Public Property MdeBelegartUmbuchung() As String
            Get
                Return _mdeBelegArtUmbuchung
            End Get
            Set(ByVal Value As String)
                _mdeBelegArtUmbuchung = Value
            End Set
        End Property

        Public Property Options() As String
            Get
                ' Nothing is normalised to an empty string on both read and write, so the option
                ' helpers always receive a string.
                If _options Is Nothing Then _options = String.Empty
                Options = _options
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                _options = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing before Initialize and after Dispose.
        ''' </summary>
        Public ReadOnly Property SpaltenCollection() As UiImportDefinitionSpaltenCollection
            Get
                Return _spaltenCollection
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Lädt eine Importdefinition vom Datenträger
        ''' </summary>
        Public Function Load(ByVal definition As String) As Boolean
            ' The definition row and its column rows come from two separate provider readers keyed
            ' by the same Mandant, program id and definition name. Reader exceptions propagate to
            ' the caller, and Using closes both readers either way.
            Using myReader As IGenericReader = UIBasicDataProvider.GetImportDefinitionReader(_man, Me.ProgrammId, definition)
                If myReader.Read() Then
                    _definitionName = myReader.GetString("Importdefinition")
                    _hasColumnTitles = ConversionHelper.ToBoolean(myReader.GetValue("Spaltentitel"))
                    _columnSeparatorCode = ConversionHelper.ToInt16(myReader.GetValue("Spaltentrennzeichen"))
                    _textSeparatorCode = ConversionHelper.ToInt16(myReader.GetValue("Textbegrenzungszeichen"))
                    ' Assigned directly, so the one-character check in the DecimalSign setter is
                    ' not applied to loaded values.
                    _decimalSign = myReader.GetString("Dezimaltrennzeichen")
                    _format = myReader.GetInt16("Format")
                    _mdeBelegArtNegative = ConversionHelper.ToString(myReader("MdeBelegArtNegative"))
                    _mdeBelegArtPositive = ConversionHelper.ToString(myReader("MdeBelegArtPositive"))
                    _mdeBelegArtUmbuchung = ConversionHelper.ToString(myReader("MdeBelegArtUmbuchung"))
                    _oem2Ansi = ConversionHelper.ToBoolean(myReader.GetValue("Oem2Ansi"))
                    _utf8ToAnsi = ConversionHelper.ToBoolean(myReader.GetValue("Utf8ToAnsi"))
                    ' May hold Nothing after loading; the Options property still reads it back as
                    ' an empty string.
                    _options = myReader.GetString("Optionen")

                    ' A new collection keeps columns of a previously loaded definition from mixing
                    ' with this one.
                    _spaltenCollection = New UiImportDefinitionSpaltenCollection

                    Using spaltenReader As IGenericReader = UIBasicDataProvider.GetImportDefinitionSpaltenReader(_man, Me.ProgrammId, definition, True, "")
                        ' Each row becomes one column in reader order. Because the collection is
                        ' keyed by name, two rows with the same name other than "*" make Add
                        ' throw.
                        Do While spaltenReader.Read()

                            Dim importDefCol As New UiImportDefinitionSpalte

                            With importDefCol
                                .Name = spaltenReader.GetString("Fieldname")
                                .Index = spaltenReader.GetInt16("Spalte")
                                .Description = spaltenReader.GetString("Bezeichnung")
                                .Type = spaltenReader.GetInt16("Datentyp")
                                .Size = spaltenReader.GetInt16("Laenge")
                                .IstPflichtfeld = spaltenReader.GetDBBoolean("Pflichtfeld")
                                ' Converts the decimal sign to its character code, e.g. ","
                                ' becomes 44. Asc needs a non-empty string, so an empty stored
                                ' sign makes Load throw on the first column row.
                                .DecimalSign = Asc(_decimalSign)
                                .Options = spaltenReader.GetString("Optionen")
                            End With

                            _spaltenCollection.Add(importDefCol)
                        Loop
                    End Using

                    Return True
                Else
                    ' A missing row is reported through Errors with error 25020 and the result
                    ' False; the settings held before the call stay unchanged.
                    Errors.AppendError(25020, "Importdefinition '" & definition & "' laden fehlgeschlagen")
                    Return False
                End If
            End Using
        End Function

        ''' <summary>
        ''' Speichert eine Importdefinition vom Datenträger
        ''' </summary>
        Public Function Save() As Boolean

            ' The validation exceptions are thrown inside the Try, so they reach the same handler
            ' as provider failures.
            Try
                If Renlarex.Core.Tools.Info.IsNullOrEmpty(_definitionName) Then Throw New OfficeLineException("'DefinitionName' nicht angegeben")
                If Renlarex.Core.Tools.Info.IsNullOrEmpty(_programmId) Then Throw New OfficeLineException("'ProgrammID' nicht angegeben")

                'Feldlänge und Inhalt prüfen
                If UiBasicFunctions.OverFieldSize(_man, "abaUAIImportDefinition", "Importdefinition", _definitionName, "", True) Then
                    ' An overflowing definition name ends the save with False; this method logs
                    ' nothing to Errors in that case.
                    Return False
                End If

                ' The provider receives the object itself, so every current property value is
                ' visible to it.
                UIBasicDataProvider.SaveImportDefinition(_man, Me)

                Return True
            Catch ex As Exception
                ' With no error sink (after Dispose) the exception is rethrown with its stack
                ' intact; otherwise it is logged and turned into False.
                If _errors Is Nothing Then
                    Throw
                Else
                    ToolsErrors.LogError(ex, _errors)
                    Return False
                End If
            End Try

        End Function

        ''' <summary>
        ''' Speichert die übergebene Spalte
        ''' </summary>
        Public Function SaveColumn(ByVal importDefCol As UiImportDefinitionSpalte) As Boolean
            ' Runs the same checks as Save on the owning definition. The given column is passed to
            ' the provider as is and need not be part of SpaltenCollection.
            Try
                If Renlarex.Core.Tools.Info.IsNullOrEmpty(_definitionName) Then Throw New OfficeLineException("'DefinitionName' nicht angegeben")
                If Renlarex.Core.Tools.Info.IsNullOrEmpty(_programmId) Then Throw New OfficeLineException("'ProgrammID' nicht angegeben")

                'Feldlänge und Inhalt prüfen
                If UiBasicFunctions.OverFieldSize(_man, "abaUAIImportDefinition", "Importdefinition", _definitionName, "", True) Then
                    Return False
                End If

                UIBasicDataProvider.SaveImportDefinitionSpalte(_man, Me, importDefCol)

                Return True
            Catch ex As Exception
                If _errors Is Nothing Then
                    Throw
                Else
                    ToolsErrors.LogError(ex, _errors)
                    Return False
                End If
            End Try
        End Function

        ''' <summary>
        ''' Has no Try block, so validation and provider exceptions reach the caller instead of
        ''' being logged to Errors.
        ''' </summary>
        Public Sub DeleteColumns()
            If Renlarex.Core.Tools.Info.IsNullOrEmpty(_definitionName) Then Throw New OfficeLineException("'DefinitionName' nicht angegeben")
            If Renlarex.Core.Tools.Info.IsNullOrEmpty(_programmId) Then Throw New OfficeLineException("'ProgrammID' nicht angegeben")

            UIBasicDataProvider.DeleteColumns(_man, Me)
        End Sub

        ''' <summary>
        ''' Funktion, die anhand definitionierter Felder tblImport Felder/Spalten neu anlegt.
        ''' Schon vorhandene Spalten werden automatisch nicht ein zweites Mal angelegt.
        ''' </summary>
        ''' <returns>True, wenn die Felder erfolgreich angelegt wurden, False wenn ein Fehler aufgetreten ist</returns>
        Public Function PrepareUserDefinedFields(ByVal importTableName As String, ByVal userClassName As String) As Boolean
            ' An empty table name is rejected with ArgumentNullException, just like Nothing.
            If importTableName Is Nothing OrElse importTableName.Length = 0 Then
                Throw New ArgumentNullException("importTableName")
            End If
            ' Without a user class name, nothing is read or altered and the Else branch reports
            ' success.
            If Not String.IsNullOrEmpty(userClassName) Then
                Dim uSemaphore As Renlarex.Core.MultiUser.Semaphore = Nothing
                Dim aList As New List(Of String)
                Dim cList As New List(Of String)
                Dim oList As New List(Of String)
                Try
                    ' Takes a write semaphore keyed on the table name so that schema changes from
                    ' different users do not overlap; Finally releases it whether the method
                    ' succeeds or fails.
                    uSemaphore = _man.MultiUserServiceMain.AquireSemaphore("UI Benutzerfelder vorbereiten", importTableName, Renlarex.Core.MultiUser.SemaphoreLockMode.Write)
                    If uSemaphore.Failed Then
                        Dim msg As String = My.Resources.Resources.DieAngeforderteRessourceX0IstDurchBenutzerX1Gesperrt
                        msg = String.Format(msg, "UI Benutzerfelder vorbereiten", uSemaphore.LockUser)
                        ' When another user holds the lock, the message names that user. The
                        ' exception is caught below and logged, and the method returns False.
                        Throw New OfficeLineException(25020, Renlarex.Core.Tools.StringHelper.ReplaceString(msg, uSemaphore.LockUser))
                    End If
                    'Benutzerfelder bzw. bestehende Spalten auslesen
                    Dim sqlCmd As String
                    Dim colCount As Integer
                    Dim colNumber As Integer
                    Dim impCol As UiImportDefinitionSpalte
                    ' WHERE 1=2 returns no rows; the reader is only used to learn the live column
                    ' count of the table.
                    Using colReader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(String.Format("SELECT * FROM {0} WHERE 1=2", importTableName))
                        colCount = colReader.FieldCount
                        ' The loop below indexes the cached schema by live column position, so a
                        ' table with more live columns than cached ones would run past the cached
                        ' list. The method stops with a message instead.
                        If colCount > _man.MainDevice.SchemaInfoProvider.GetTableInfo(importTableName).Columns.Count Then
                            Dim msg As String = My.Resources.Resources.SchemainformationenDerDatenbankX0GeaendertNeustart
                            msg = String.Format(msg, importTableName)
                            Throw New OfficeLineException(msg)
                        End If
                        ' aList collects every existing table column whose name starts with USER_,
                        ' compared case-insensitively.
                        For colNumber = 0 To colCount - 1
                            If UCase(Left(_man.MainDevice.SchemaInfoProvider.GetTableInfo(importTableName).Columns(colNumber).Name, 5)) = "USER_" Then
                                aList.Add(_man.MainDevice.SchemaInfoProvider.GetTableInfo(importTableName).Columns(colNumber).Name)
                            End If
                        Next
                        ' Sorts each USER_ column of the definition: a column missing from the
                        ' table goes to cList to be created, and a column whose table type differs
                        ' goes to both oList and cList to be dropped and recreated.
                        For Each impCol In SpaltenCollection
                            If UCase(Left(impCol.Name, 5)) = "USER_" Then
                                If _man.MainDevice.SchemaInfoProvider.GetTableInfo(importTableName).Columns.Contains(impCol.Name) Then
                                    Dim [cType] As Type = _man.MainDevice.SchemaInfoProvider.GetTableInfo(importTableName).Columns.Item(impCol.Name).DataType
                                    ' A matching system type counts as equal, and so does a Date
                                    ' definition stored in a String table column; the empty Then
                                    ' branch leaves such columns untouched.
                                    If UiBasicFunctions.GetSystemTypeOfNumber(impCol.Type) Is [cType] OrElse (impCol.Type = VisualBasicType.Date And [cType] Is GetType(String)) Then
                                    Else
                                        oList.Add(impCol.Name)
                                        cList.Add(impCol.Name)
                                    End If
                                Else
                                    cList.Add(impCol.Name)
                                End If
                            End If
                        Next
                    End Using
                    ' Projected width = current columns - dropped + created. E.g. 250 existing, 1
                    ' dropped and 8 created gives 257, which is above the 255 cap, so the branch
                    ' below is taken.
                    If colCount - oList.Count + cList.Count > 255 Then
                        'Nachsehen, ob nicht bereits vorhandene Benutzerfelder attachiert wurden
                        sqlCmd = String.Format("SELECT Field FROM USysClassFields WHERE (Class = {0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(userClassName))
                        ' USER_ columns attached to this user class in USysClassFields are removed
                        ' from aList; only unattached USER_ columns remain in it.
                        Using attachedColReader As Renlarex.OfficeLine.Data.IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sqlCmd)
                            Do While attachedColReader.Read()
                                If aList.Contains(attachedColReader.GetString("Field")) Then
                                    aList.Remove(attachedColReader.GetString("Field"))
                                End If
                            Loop
                        End Using
                        ' Columns already counted as dropped are taken out of aList so they are
                        ' not subtracted twice.
                        For Each s As String In oList
                            If aList.Contains(s) Then
                                aList.Remove(s)
                            End If
                        Next
                        'Tabelle enthält schon die maximale Anzahl der erlaubten Spalten, es kann gar nichts dazu gegeben werden
                        If colCount - oList.Count + cList.Count - aList.Count > 255 Then
                            Throw New OfficeLineException(String.Format(My.Resources.Resources.errImportTableX0Overflow, importTableName))
                        End If
                    Else
                        ' Below the cap aList plays no further part, so it is emptied.
                        aList.Clear()
                    End If
                    'From System entfernt, die bereits vorhanden sind
                    For Each s As String In oList
                        ' Drops run before adds, so a column whose type changed is re-added under
                        ' the same name. A "]" in the column name is doubled for the bracketed
                        ' identifier.
                        sqlCmd = "ALTER TABLE " & importTableName & " DROP COLUMN [" & s.Replace("]", "]]") & "];"
                        _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlCmd)
                    Next
                    'To System hinzufügen
                    For Each s As String In cList
                        Dim colAttrib As String = String.Empty
                        sqlCmd = "ALTER TABLE " & importTableName & " ADD [" & s.Replace("]", "]]") & "]"
                        ' The key lookup succeeds because every name in cList was taken from this
                        ' collection.
                        impCol = SpaltenCollection.Item(s)
                        'Spalte ist Betrag
                        If impCol.Type = VisualBasicType.Currency Then
                            colAttrib = "MONEY"
                        ElseIf impCol.Type = VisualBasicType.Date Then
                            colAttrib = "DATETIME"
                        ElseIf impCol.Type = VisualBasicType.String Then
                            colAttrib = "VARCHAR(" & impCol.Size & ")"
                        ElseIf impCol.Type = VisualBasicType.Integer Then
                            colAttrib = "SMALLINT"
                        ElseIf impCol.Type = VisualBasicType.Long Then
                            colAttrib = "INT"
                        ElseIf impCol.Type = VisualBasicType.Variant Then
                            colAttrib = "VARCHAR(MAX)"
                        Else
                            colAttrib = String.Empty
                        End If
                        ' Types without a mapping produce no statement, so such columns are
                        ' neither added nor reported, even if they were dropped above.
                        If Len(colAttrib) > 0 Then
                            sqlCmd = sqlCmd & " " & colAttrib & ";"
                            _man.MainDevice.GenericConnection.ExecuteNonQuery(sqlCmd)
                        End If
                    Next
                    Return True
                Catch ex As Exception
                    ' Every failure, including lock and overflow exceptions, is logged to Errors
                    ' and returns False. ALTER statements that already ran are not undone in this
                    ' method.
                    ToolsErrors.LogError(ex, Errors)
                    Return False
                Finally
                    If uSemaphore IsNot Nothing Then
                        ToolsErrors.DisposeSemaphore(uSemaphore)
                    End If
                End Try
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Converts the value to its option-string form and replaces or appends that parameter
        ''' inside Options. The Catch only rethrows, so errors reach the caller unchanged.
        ''' </summary>
        Public Sub SetOptionValue(ByVal optionName As String, ByVal value As Object, ByVal datentyp As VisualBasicType)
            Try
                'Value als String konvertieren
                Dim newValue As String = UiBasicFunctions.GetOptionValueString(value, datentyp, True)
                'Parameter in Options ersetzen bzw. anhängen
                Options = Renlarex.Core.Tools.Expression.SetParameter(Options, optionName, newValue)

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Reads one parameter back out of the Options string through the shared option-list
        ''' helper.
        ''' </summary>
        Public Function GetOptionValue(ByVal optionName As String) As Object
            Return UiBasicFunctions.GetOptionListValue(Options, optionName)
        End Function


#End Region

    End Class

    ''' <summary>
    ''' Klasse zur Bearbeitung einer einzelnen Spalte der Importdefinition
    ''' </summary>
    Public Class UiImportDefinitionSpalte

#Region " Declarations "

        ''' <summary>
        ''' Character code of the owning definition's decimal sign, set by Load.
        ''' </summary>
        Private _decimalSign As Int16

        Private _description As String
        ''' <summary>
        ''' Column position read from Spalte; for columns named "*" it also forms part of the
        ''' collection key.
        ''' </summary>
        Private _index As Int16
        Private _istPflichtfeld As Boolean

        Private _name As String
        Private _size As Int16
        Private _type As VisualBasicType
        Private _options As String

#End Region

#Region " Constructor "

        ''' <summary>
        ''' A fresh column has an empty name and therefore the empty string as its collection key.
        ''' </summary>
        Public Sub New()
            _name = String.Empty
            _description = String.Empty
            _type = VisualBasicType.Empty
        End Sub

#End Region

#Region " Properties "

        Public Property DecimalSign() As Int16
            Get
                Return _decimalSign
            End Get
            Set(ByVal Value As Int16)
                _decimalSign = Value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal Value As String)
                _description = Value
            End Set
        End Property

        Public Property Index() As Int16
            Get
                Return _index
            End Get
            Set(ByVal Value As Int16)
                _index = Value
            End Set
        End Property

        Public Property IstPflichtfeld() As Boolean
            Get
                Return _istPflichtfeld
            End Get
            Set(ByVal Value As Boolean)
                _istPflichtfeld = Value
            End Set
        End Property

        ''' <summary>
        ''' The name is the collection key. Changing it on a column already stored in a
        ''' KeyedCollection does not update the key used for lookups.
        ''' </summary>
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                _name = Value
            End Set
        End Property

        Public Property Size() As Int16
            Get
                Return _size
            End Get
            Set(ByVal Value As Int16)
                _size = Value
            End Set
        End Property

        Public Property Type() As VisualBasicType
            Get
                Return _type
            End Get
            Set(ByVal Value As VisualBasicType)
                _type = Value
            End Set
        End Property

        Public Property Options() As String
            Get
                If _options Is Nothing Then _options = String.Empty
                Options = _options
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                _options = Value
            End Set
        End Property

        ''' <summary>
        ''' Same option handling as on the definition, applied to this column's own Options string.
        ''' </summary>
        Public Sub SetOptionValue(ByVal optionName As String, ByVal value As Object, ByVal datentyp As VisualBasicType)
            Try
                'Value als String konvertieren
                Dim newValue As String = UiBasicFunctions.GetOptionValueString(value, datentyp, True)
                'Parameter in Options ersetzen bzw. anhängen
                Options = Renlarex.Core.Tools.Expression.SetParameter(Options, optionName, newValue)

            Catch ex As Exception
                Throw
            End Try
        End Sub

        Public Function GetOptionValue(ByVal optionName As String) As Object
            Return UiBasicFunctions.GetOptionListValue(Options, optionName)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Collection für UiImportDatas
    ''' </summary>
    Public Class UiImportDefinitionSpaltenCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, UiImportDefinitionSpalte)

#Region " Overrides "

        ''' <summary>
        ''' Columns named "*" are keyed by "*" plus their index, e.g. index 3 gives "*3", so several
        ''' "*" columns can coexist while every other name must be unique.
        ''' </summary>
        Protected Overrides Function GetKeyForItem(ByVal item As UiImportDefinitionSpalte) As String
            If item.Name.Equals("*") Then
                Return "*" & item.Index
            Else
                Return item.Name
            End If
        End Function

#End Region

    End Class

End Namespace
