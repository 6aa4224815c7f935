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

    ''' <summary>
    '''     The error logging 021's callers reach as LogError: that of 011's Integration.Tools
    ''' </summary>
    Public Sub LogError(ByVal ex As System.Exception, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
        belnetor.OfficeLine.Integration.Tools.LogError(ex, errors)
    End Sub
End Module
