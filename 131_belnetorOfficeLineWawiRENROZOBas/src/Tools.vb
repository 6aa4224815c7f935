' Provides message-box output and cleanup for readers, recordsets and semaphores; each cleanup
' routine returns at once when given Nothing.
Imports Renlarex.Core
Imports Renlarex.Core.FileSystem
Imports Renlarex.Core.Log
Imports Renlarex.Core.ComObjects.ComHelper
Imports Renlarex.Core.Tools.DateTimeHelper
Imports Renlarex.Core.Tools.StringHelper
Imports Renlarex.Core.Tools.FileSystemHelper
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Wawi.abaTools.Functions

Module Tools
    Private Const _modulname As String = "basTools"

    Private Const _appPropertyDate = "ELBELORDate"
    Private Const _appPropertyId As String = "ELBELORAppId"
    Private Const _appPropertyManJahr As String = "ELBELORManJahr"
    Private Const _maxErrors As Short = 5
    Private _date As Date

    Public Function Message(ByVal message_1 As String,
                            Optional ByRef nButtons As MsgBoxStyle = MsgBoxStyle.OkOnly,
                            Optional ByVal title As String = "") As MsgBoxResult

        ' Line breaks become "|" and tabs become "~" before display, so the text appears on one
        ' line with those markers.
        message_1 = ReplaceString(message_1, vbCrLf, "|")
        message_1 = ReplaceString(message_1, vbTab, "~")

        If Len(title) = 0 Then
            ' An empty title falls back to the executing assembly's full name, which includes its
            ' version and culture.
            title = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        End If
        Beep()
        Return MsgBox(message_1, nButtons, title)

    End Function


    Public Sub DisposeReader(ByVal reader As IGenericReader)
        If (reader Is Nothing) Then Exit Sub
        ' Errors from Close are dropped so that Dispose in Finally still runs.
        Try
            reader.Close()
        Catch ex As Exception
        Finally
            reader.Dispose()
        End Try
    End Sub

    Public Sub DisposeRecordset(ByVal rs As IGenericRecordset)
        If (rs Is Nothing) Then Exit Sub

        ' Close runs only on an open recordset. An exception from Close here is not caught, so
        ' Dispose is then skipped.
        If (rs.State = GenericRecordsetState.adStateOpen) Then
            rs.Close()
        End If
        rs.Dispose()
    End Sub

    Public Sub DisposeSemaphore(ByVal sema As Renlarex.Core.MultiUser.Semaphore)
        If (sema Is Nothing) Then Exit Sub

        sema.Dispose()
    End Sub
End Module
