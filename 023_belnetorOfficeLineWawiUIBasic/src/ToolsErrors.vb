' Shared helpers that close and dispose data-access objects while accepting Nothing, and that turn
' an exception into an error entry.
Imports log4net
Imports belnetor.OfficeLine.Shared
Imports Renlarex.Core.MultiUser
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Locking
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.Settings.OfficeLine


Public Class ToolsErrors

    Public Shared Sub DisposeRecordset(ByVal rs As IGenericRecordset)
        If rs Is Nothing Then Return
        If rs.State = GenericRecordsetState.RSTATE_OPEN Then rs.Close()
        Dim disp = DirectCast(rs, IDisposable)
        disp.Dispose()
    End Sub

    Public Shared Sub DisposeReader(ByVal reader As IGenericReader)
        If reader Is Nothing Then Return

        ' Dispose sits in Finally and a failure in Close is swallowed, so the reader is disposed
        ' even when Close throws.
        Try
            Try
                reader.Close()
            Catch ignored As Exception
                ' Fehler beim Schließen des Readers darf keine Auswirkungen haben
            End Try
        Finally
            Dim disp = DirectCast(reader, IDisposable)
            disp.Dispose()
        End Try
    End Sub

    Public Shared Sub DisposeSemaphore(ByVal sema As Semaphore)
        If sema Is Nothing Then Return
        sema.Dispose()
    End Sub

    ''' <summary>
    ''' Same number as UIEnum.UI_ERROR_CODES.Err_Default.
    ''' </summary>
    Const errUIDefault = 25020

    Public Shared Sub LogError(ByVal ex As Exception, ByVal errors As ApplicationStateInfo)

        Dim ErrorMessage As String = String.Empty

        ' Debug mode adds the stack trace to the text; otherwise only the message is recorded.
        ' Both cases use the error code 25020.
        If ConfigurationService.CommonSettings.IsDebugMode Then
            ErrorMessage = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
        Else
            ErrorMessage = ex.Message
        End If

        errors.AppendError(errUIDefault, ErrorMessage)

    End Sub

End Class
