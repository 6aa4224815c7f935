Imports Renlarex.Core
Imports Renlarex.OfficeLine

Public Module basTools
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

    ''' <summary>
    '''     A number of pallets as the rough plan (022) keeps it: two decimals
    ''' </summary>
    Public Function FormatAnzahlPaletten(ByVal anzahl As Decimal) As Decimal
        Return Math.Round(anzahl, 2, MidpointRounding.AwayFromZero)
    End Function
End Module
