' The information entry that 019's label print writes through TraceLog (defined in no piece of the class).
Partial Public Class TraceLog

    Public Shared Sub Information(ByVal message As String)
        Logger.Information(message)
    End Sub

End Class
