' Own missing logic: the base of the file importers (121 BelegImporter, 125 PalettenImporter), written from their calls.
Imports belnetor.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper
Imports log4net
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic

Namespace BusinessLogic
    ''' <summary>
    ''' Holds the state every importer shares: Mandant, import definition, counters, import id,
    ''' errors and the protocol. The protocol is buffered until Dispose, so the counts and
    ''' ProtokollToUiProtokoll see the entries of the run.
    ''' </summary>
    Public MustInherit Class ImporterBase
        Implements IImporter

        Protected _log As ILog
        Protected _logName As String

        ''' <summary>
        ''' Set only by Initialize and cleared by Dispose. The lazy Protokoll getter and
        ''' ProtokollToUiProtokoll both read it, so Initialize has to run before either of them is
        ''' used.
        ''' </summary>
        Private _man As Mandant
        Private _importdefinition As UiImportDefinition
        Private _isSilent As Boolean
        ''' <summary>
        ''' Belegdatum and Belegjahr are set together, and only by SetBelegdatumAndBelegjahr. Before
        ''' that call they hold the Date default and 0.
        ''' </summary>
        Private _belegdatum As Date
        Private _belegjahr As Short
        ''' <summary>
        ''' The three counters are plain storage. Nothing in this class advances or resets them, so
        ''' whoever runs the import keeps them current.
        ''' </summary>
        Private _totalRecords As Integer
        Private _currentRecord As Integer
        Private _importedRecords As Integer
        ''' <summary>
        ''' Stays 0 until SetImportId is called. ProtokollToUiProtokoll passes it on as it is.
        ''' </summary>
        Private _importId As Integer
        ''' <summary>
        ''' Created on the first read of Protokoll, not in a constructor. Dispose sets it back to
        ''' Nothing after the flush.
        ''' </summary>
        Private _protokoll As Protokoll
        Private _errors As ApplicationStateInfo
        Private _message As Message

        Public MustOverride ReadOnly Property Log As ILog Implements IImporter.Log
        Public MustOverride ReadOnly Property LogName As String Implements IImporter.LogName

        Public ReadOnly Property Mandant As Mandant
            Get
                Return _man
            End Get
        End Property

        Public Property IsSilent As Boolean Implements IImporter.IsSilent
            Get
                Return _isSilent
            End Get
            Set(value As Boolean)
                _isSilent = value
            End Set
        End Property

        Public ReadOnly Property Belegdatum As Date Implements IImporter.Belegdatum
            Get
                Return _belegdatum
            End Get
        End Property

        Public ReadOnly Property Belegjahr As Short Implements IImporter.Belegjahr
            Get
                Return _belegjahr
            End Get
        End Property

        Public Property TotalRecords As Integer Implements IImporter.TotalRecords
            Get
                Return _totalRecords
            End Get
            Set(value As Integer)
                _totalRecords = value
            End Set
        End Property

        Public Property CurrentRecord As Integer Implements IImporter.CurrentRecord
            Get
                Return _currentRecord
            End Get
            Set(value As Integer)
                _currentRecord = value
            End Set
        End Property

        Public Property ImportedRecords As Integer Implements IImporter.ImportedRecords
            Get
                Return _importedRecords
            End Get
            Set(value As Integer)
                _importedRecords = value
            End Set
        End Property

        Public ReadOnly Property ImportId As Integer Implements IImporter.ImportId
            Get
                Return _importId
            End Get
        End Property

        ''' <summary>
        ''' Goes through the Protokoll getter, so reading the id before any entry exists creates the
        ''' protocol object.
        ''' </summary>
        Public ReadOnly Property ProtokollId As Integer Implements IImporter.ProtokollId
            Get
                Return Protokoll.ProtokollId
            End Get
        End Property

        Public Property Protokoll As Protokoll Implements IImporter.Protokoll
            Get
                ' Lazy creation uses whatever _man holds at that moment, so a read before
                ' Initialize builds the protocol with Nothing as its Mandant. Setting Nothing
                ' through the setter makes the next read build a fresh protocol.
                If _protokoll Is Nothing Then
                    _protokoll = New Protokoll(_man, False)
                End If
                Return _protokoll
            End Get
            Set(value As Protokoll)
                _protokoll = value
            End Set
        End Property

        Public Property Errors As ApplicationStateInfo Implements IImporter.Errors
            Get
                ' Created on first read. Assigning Nothing resets it, so the next read returns a
                ' new, empty ApplicationStateInfo. Dispose leaves this field as it is.
                If _errors Is Nothing Then
                    _errors = New ApplicationStateInfo
                End If
                Return _errors
            End Get
            Set(value As ApplicationStateInfo)
                _errors = value
            End Set
        End Property

        Public Property Message As Message Implements IImporter.Message
            Get
                ' Same lazy pattern as Errors, but Dispose drops this one, so a read after Dispose
                ' yields a new Message.
                If _message Is Nothing Then
                    _message = New Message
                End If
                Return _message
            End Get
            Set(value As Message)
                _message = value
            End Set
        End Property

        Public Property Importdefinition As UiImportDefinition Implements IImporter.Importdefinition
            Get
                Return _importdefinition
            End Get
            Set(value As UiImportDefinition)
                _importdefinition = value
            End Set
        End Property

        ''' <summary>
        ''' Only stores the three values and returns True. An override that adds checks should call
        ''' MyBase.Initialize so that Mandant and the import definition are set.
        ''' </summary>
        Public Overridable Function Initialize(man As Mandant, importdef As UiImportDefinition, silent As Boolean) As Boolean Implements IImporter.Initialize
            _man = man
            _importdefinition = importdef
            _isSilent = silent
            Return True
        End Function

        Public MustOverride Function PrepareUseFields() As Boolean Implements IImporter.PrepareUseFields

        ''' <summary>
        ''' A year of 0 takes the year of the date.
        ''' </summary>
        Public Overridable Function SetBelegdatumAndBelegjahr(datum As Date, Optional jahr As Short = 0) As Boolean Implements IImporter.SetBelegdatumAndBelegjahr
            _belegdatum = datum
            ' With datum in the year 2024, jahr 0 gives 2024, and jahr 2023 gives 2023 even though
            ' datum lies in 2024. A negative jahr also falls back to the date's year. Every year a
            ' Date can hold (1 to 9999) fits in Short.
            _belegjahr = If(jahr > 0, jahr, CShort(datum.Year))
            Return True
        End Function

        Public Sub SetImportId(id As Integer) Implements IImporter.SetImportId
            _importId = id
        End Sub

        Public MustOverride Sub Import(file As String) Implements IImporter.Import
        Public MustOverride Function ImportPrewView(file As String, maxRecords As Integer) As UiStringCollection Implements IImporter.ImportPrewView

        Public Function CountProtokollInfos() As Integer Implements IImporter.CountProtokollInfos
            ' Each call walks all protocol items again. Entries with other severities, such as
            ' Verbose, are counted by none of the three counters.
            Return Protokoll.Items().Where(Function(p) p.Severity = TraceLevel.Info).Count
        End Function

        Public Function CountProtokollWarnings() As Integer Implements IImporter.CountProtokollWarnings
            Return Protokoll.Items().Where(Function(p) p.Severity = TraceLevel.Warning).Count
        End Function

        Public Function CountProtokollErrors() As Integer Implements IImporter.CountProtokollErrors
            Return Protokoll.Items().Where(Function(p) p.Severity = TraceLevel.Error).Count
        End Function

        Public Sub AppendErrors(err As ApplicationStateInfo) Implements IImporter.AppendErrors
            ' These errors land in the protocol, not in the Errors property, so the three protocol
            ' counts include them.
            Protokoll.AddFormApplicationStateInfo(err)
        End Sub

        Public Function ProtokollToUiProtokoll() As UiProtokoll Implements IImporter.ProtokollToUiProtokoll
            ' Reads ProgrammId from the import definition, so Initialize or the Importdefinition
            ' setter must have run first.
            Return UiBasicFunctions.ProtokollToUiProtokoll(_man, Protokoll, _importdefinition.ProgrammId, ImportId, False)
        End Function

        ''' <summary>
        ''' Writes the buffered protocol to abaProtokoll and drops the state.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Flushing before the field is cleared writes out the buffered entries. A second
            ' Dispose finds Nothing here and writes nothing again.
            If _protokoll IsNot Nothing Then
                _protokoll.Flush()
                _protokoll = Nothing
            End If
            _importdefinition = Nothing
            _message = Nothing
            _man = Nothing
        End Sub

    End Class
End Namespace
