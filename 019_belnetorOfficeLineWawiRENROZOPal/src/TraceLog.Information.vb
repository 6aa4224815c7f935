' The information and error entries that 019's label print writes through TraceLog (defined in no piece of the class).
Partial Public Class TraceLog

    Public Shared Sub Information(ByVal message As String)
        Logger.Information(message)
    End Sub

    Public Shared Sub [Error](ByVal message As String)
        Logger.[Error](message)
    End Sub

End Class
