' Collects log entries for one log run of a Mandant and writes each as a row of abaProtokoll. With
' autoflush on, every Add method saves its entry at once; otherwise entries wait in a list until
' Flush or until Autoflush is switched on. The first save fetches a new ProtokollID through
' GetBelnetorTan when none was given, or, for a given ID, reads the highest stored Index once so
' numbering continues. ProtokollEntity carries the values between the Add methods and
' saveProtokolItem.
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools

#Region "Namespace Imports"

#End Region

#Region "Class"
Public Class Protokoll
    Private _man As Mandant
    Private _list As List(Of ProtokollEntity)
    Private _protokollId As Integer
    ''' <summary>
    ''' Backs Autoflush; read by every Add method to choose between saving and buffering.
    ''' </summary>
    Private _autoFlash As Boolean
    'Index der Einträge für hinzufügen in Datenbank
    Private _index As Integer = 0

#Region "Properties"
    Public Property Autoflush() As Boolean
        Get
            Return _autoFlash
        End Get
        Set(ByVal value As Boolean)

            ' Turning it on flushes the buffer at once; turning it off keeps what is already
            ' buffered.
            _autoFlash = value
            If _autoFlash Then
                Me.Flush()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stays 0 until the first save when no ID was passed to the constructor.
    ''' </summary>
    Public ReadOnly Property ProtokollId() As Integer
        Get
            Return _protokollId
        End Get
    End Property
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Entries of an existing log run are appended after its highest stored Index.
    ''' </summary>
    Public Sub New(ByVal man As Mandant, ByVal autoflush As Boolean, ByVal protokollId As Integer)
        Me.New(man, autoflush)
        _protokollId = protokollId

    End Sub
    Public Sub New(ByVal man As Mandant, ByVal autoflush As Boolean)
        _autoFlash = autoflush
        _list = New List(Of ProtokollEntity)
        _man = man

    End Sub

#End Region

#Region "Methods"

    Public Sub AddFormApplicationStateInfo(ByVal errors As ApplicationStateInfo)

        If errors Is Nothing Then
            Exit Sub
        End If

        ' Only Error and Warning entries are copied; the number becomes the key text and other
        ' severities are dropped.
        For Each error_ In errors

            If error_.Severity = ApplicationStateSeverity.Error Then
                Me.AddError(error_.Source, error_.Number.ToString(), error_.Description)
            End If

            If error_.Severity = ApplicationStateSeverity.Warning Then
                Me.AddWarning(error_.Source, error_.Number.ToString(), error_.Description)
            End If

        Next

    End Sub

    Public Sub AddError(ByVal source As String, ByVal key As String, ByVal message As String)
        Dim item = New ProtokollEntity(source, key, message, TraceLevel.Error)
        If _autoFlash Then
            Me.saveProtokolItem(item)
        Else
            _list.Add(item)
        End If


    End Sub

    'Einen Error der in einem Try Catch aufgetreten ist in Formatierter form einfügen
    Public Sub AddError(ByVal source As String, ByVal key As String, ByVal ex As Exception)
        ' Message and stack trace go on two lines; ex must not be Nothing.
        Dim item = New ProtokollEntity(source, key, String.Format("Message: {0}{2}StackTrace: {1}", ex.Message, ex.StackTrace, vbCrLf), TraceLevel.Error)
        If _autoFlash Then
            Me.saveProtokolItem(item)
        Else
            _list.Add(item)
        End If

    End Sub
    Public Sub AddWarning(ByVal source As String, ByVal key As String, ByVal message As String)
        Dim item = New ProtokollEntity(source, key, message, TraceLevel.Warning)
        If _autoFlash Then
            Me.saveProtokolItem(item)
        Else
            _list.Add(item)
        End If

    End Sub

    Public Sub AddInfo(ByVal source As String, ByVal key As String, ByVal message As String)

        Dim item = New ProtokollEntity(source, key, message, TraceLevel.Info)
        If _autoFlash Then
            Me.saveProtokolItem(item)
        Else
            _list.Add(item)
        End If

    End Sub
    'Gibt die noch nicht gespeicherten Einträge zurück
    Public Function Items() As List(Of ProtokollEntity)
        ' The live list is returned, not a copy, so changes by the caller change what Flush will
        ' save.
        Return _list
    End Function
    'Speichert die noch nicht gespeicherten Einträge in die Datenbank
    Public Sub Flush()
        If Me._list.Count = 0 Then
            Exit Sub
        End If
        Dim item As ProtokollEntity
        ' The list is cleared only after every save succeeded; if one throws, all entries,
        ' including those already written, stay buffered and a later Flush writes them again with
        ' new indexes.
        For Each item In _list
            Me.saveProtokolItem(item)
        Next
        _list.Clear()
    End Sub

    'Command zusammen stellen und ausführen (z.b INSERT INTO abaProtokoll ... )
    Private Sub saveProtokolItem(ByVal entity As ProtokollEntity)
        Dim sb As New StringBuilder()

        'Get TAN
        If _protokollId = 0 Then
            ' A new ID means no stored rows, so the ElseIf skips the Index query and _index starts
            ' from 0.
            _protokollId = Global.belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(_man, "abaProtokoll", 1)
        ElseIf _index = 0 Then
            ' ISNULL turns an empty log run into 0, so the first row then gets Index 1; the query
            ' runs only while _index is 0.
            Dim cmd As IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT ISNULL(MAX([Index]), 0) FROM abaProtokoll WHERE Mandant = @Mandant AND ProtokollID = @ProtokollID")
            cmd.AppendInParameter("Mandant", GetType(Int16), CType(_man, MandantBase).Id)
            cmd.AppendInParameter("ProtokollID", GetType(Int32), _protokollId)
            _index = CInt(cmd.ExecuteScalar())
        End If
        ' Index counts saved rows and continues after the highest index already stored for
        ' this ProtokollID (starting at 1 for a new one). It is raised before the
        ' insert, so a failed insert still uses up a number.
        _index += 1
        ' Values are written into the statement text; text fields pass through
        ' SqlStrings.ToSqlString.
        sb.Append("INSERT INTO abaProtokoll (Mandant, ProtokollID, [Index], [Source], [Key], [Message], [Level]) VALUES ")
        sb.Append("(")
        sb.AppendFormat("{0}", CType(_man, MandantBase).Id)
        sb.AppendFormat(", {0}", _protokollId)
        sb.AppendFormat(", {0}", _index)
        ' Source and Key are cut to 50 characters and Message to 4000, e.g. a 60-character source
        ' keeps its first 50; a Nothing field throws on Length.
        If entity.Source.Length > 50 Then
            sb.AppendFormat(", {0}", SqlStrings.ToSqlString(entity.Source.Substring(0, 50)))
        Else
            sb.AppendFormat(", {0}", SqlStrings.ToSqlString(entity.Source))
        End If
        If entity.Key.Length > 50 Then
            sb.AppendFormat(", {0}", SqlStrings.ToSqlString(entity.Key.Substring(0, 50)))
        Else
            sb.AppendFormat(", {0}", SqlStrings.ToSqlString(entity.Key))
        End If
        If entity.Message.Length > 4000 Then
            sb.AppendFormat(", {0}", SqlStrings.ToSqlString(entity.Message.Substring(0, 4000)))
        Else
            sb.AppendFormat(", {0}", SqlStrings.ToSqlString(entity.Message))
        End If
        ' The TraceLevel number is stored, e.g. 1 for Error, 2 for Warning, 3 for Info.
        sb.AppendFormat(", {0}", ConversionHelper.ToInt16(entity.Severity))
        sb.Append(")")
        _man.MainDevice.GenericConnection.ExecuteNonQuery(sb.ToString())


    End Sub

#End Region

End Class
#End Region
