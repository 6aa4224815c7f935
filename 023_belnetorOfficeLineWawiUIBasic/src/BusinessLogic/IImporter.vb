' Declares what one import run exposes: it is set up with a Mandant, a UiImportDefinition and a
' silent flag, and given a document date, year and import id. It then reads a file through Import
' or returns a limited preview, while keeping record counters, errors and a protocol that it can
' count by severity and convert to a UiProtokoll. Inheriting IDisposable lets callers release it
' with Using.
Imports System
Imports log4net
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports belnetor.OfficeLine.Wawi.UI.Basic.Helper

Namespace BusinessLogic
Public Interface IImporter
    Inherits IDisposable

    ReadOnly Property Log As ILog
    ReadOnly Property LogName As String
    Property IsSilent As Boolean
    ReadOnly Property Belegdatum As Date
    ReadOnly Property Belegjahr As Short
    Property TotalRecords As Integer
    Property CurrentRecord As Integer
    Property ImportedRecords As Integer
    ReadOnly Property ImportId As Integer
    ReadOnly Property ProtokollId As Integer
    Property Protokoll As Global.belnetor.OfficeLine.Shared.Protokoll
    Property Errors As ApplicationStateInfo
    Property Message As Message
    Property Importdefinition As UiImportDefinition


    Function Initialize(ByVal man As Mandant, ByVal importdef As UiImportDefinition, ByVal silent As Boolean) As Boolean
    Function PrepareUseFields() As Boolean

    Function SetBelegdatumAndBelegjahr(ByVal datum As Date, Optional ByVal jahr As Short = 0) As Boolean
    Sub SetImportId(ByVal id As Integer)

    Sub Import(ByVal file As String)
    ''' <summary>
    ''' The preview comes back as a UiStringCollection, whose items get the keys "1", "2", "3" and
    ''' so on when added without a key.
    ''' </summary>
    Function ImportPrewView(ByVal file As String, ByVal maxRecords As Integer) As UiStringCollection

    Function CountProtokollInfos() As Integer
    Function CountProtokollWarnings() As Integer
    Function CountProtokollErrors() As Integer

    Sub AppendErrors(ByVal err As ApplicationStateInfo)

    Function ProtokollToUiProtokoll() As UiProtokoll

End Interface
End Namespace
