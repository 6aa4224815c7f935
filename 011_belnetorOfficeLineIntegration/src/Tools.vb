' Shared helpers that turn an exception into an error entry of an ApplicationStateInfo and close
' and dispose recordsets, readers and semaphores, passing over Nothing. They also read the debug
' flags from the common settings and hand out one cached logger.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.Settings.OfficeLine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Logging
Imports Renlarex.Core.MultiUser

Public Class Tools

#Region "Eigenschaften"

    Private _date As Date

    Const _appPropertyDate As String = "ELBELORDate"
    Private Shared _logger As ILogger

#End Region

#Region "Static Methods"

    ''' <summary>
    ''' Schreibt bei einem Fehler in Abhänigkeit der Systemeinstellungen den Fehler in Die applikationsstate Info 
    ''' </summary>
    ''' <param name="ex"></param>
    ''' <param name="errors"></param>
    ''' <remarks></remarks>
    Public Shared Sub LogError(ByVal ex As System.Exception, ByVal errors As ApplicationStateInfo)

        Dim sErr As String = String.Empty
        ' Without a collection a new one is created for this call, so AppendError below has an
        ' object to work on.
        If errors Is Nothing Then errors = New ApplicationStateInfo

        ' In debug mode the text holds both the message and the stack trace, otherwise only the
        ' message; either way it is appended under error number 25020.
        If ConfigurationService.CommonSettings.IsDebugMode Then
            sErr = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
        Else
            sErr = ex.Message
        End If

        errors.AppendError(25020, sErr)

    End Sub

    Public Shared Sub DisposeRecordset(ByVal rs As IGenericRecordset)

        If rs Is Nothing Then Return
        ' Only an open recordset is closed, but it is disposed in either case.
        If rs.State = GenericRecordsetState.Open Then rs.Close()
        rs.Dispose()

    End Sub

    Public Shared Sub DisposeReader(ByVal reader As IGenericReader)

        If reader Is Nothing Then Return

        ' An exception from Close is swallowed, so Dispose in Finally still runs.
        Try
            reader.Close()
        Catch ex As Exception
        Finally
            reader.Dispose()
        End Try

    End Sub


    Public Shared Sub DisposeSemaphore(ByVal sema As Semaphore)

        If sema Is Nothing Then Return
        sema.Dispose()

    End Sub

    Public Shared Function IsDebugMode() As Boolean
        Return ConfigurationService.CommonSettings.IsDebugMode
    End Function
    Public Shared Function IsDebugDll() As Boolean
        Return ConfigurationService.CommonSettings.IsDebugDll
    End Function
    Public Shared Function TraceLog() As ILogger

        ' Created on first use and kept in a shared field, so every later call returns the same
        ' logger.
        If _logger Is Nothing Then _logger = LogManager.GetLogger()

        Return _logger
    End Function

#End Region

End Class
