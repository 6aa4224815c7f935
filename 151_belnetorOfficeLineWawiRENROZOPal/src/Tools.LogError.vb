' The error logging the label jobs and the pallet processing reach as Tools.LogError (or LogError): that of 011's
' Integration.Tools, as 019's Tools does.
Partial Module Tools

    Public Sub LogError(ByVal ex As System.Exception, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
        belnetor.OfficeLine.Integration.Tools.LogError(ex, errors)
    End Sub

End Module
