Imports Renlarex.Core
Imports Renlarex.OfficeLine

Module basTools
    ''' <summary>
    '''     Dispose Semaphore
    ''' </summary>
    Public Sub DisposeSemaphore(ByVal sema As MultiUser.Semaphore)
        ' A Nothing semaphore is ignored, so callers need no null check.
        If sema Is Nothing Then Return
        sema.Dispose()
    End Sub
End Module
