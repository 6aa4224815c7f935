' The rental engine's helper module (belnetor.OfficeLine.Wawi.Verleihung.Bfct, imported by Verleihbuchungen) and its
' global objects abaBasicFunctions / abaVerleihbewegungsarten, which no folder of the first commit holds.
Imports Renlarex.OfficeLine.Data

Friend Module Bfct

    Friend ReadOnly abaBasicFunctions As New BasicFunctions
    Friend ReadOnly abaVerleihbewegungsarten As New Verleihbewegungsarten

    ''' <summary>The application (posting) date: today.</summary>
    Public ReadOnly Property AppDate As Date
        Get
            Return Date.Today
        End Get
    End Property

    Public Function LoadResString(ByVal id As Short) As String
        Return My.Resources.ResourceManager.GetString("str" & id)
    End Function

    Public Sub DisposeRecordset(ByVal rs As IGenericRecordset)
        If rs Is Nothing Then Exit Sub
        If rs.State = GenericRecordsetState.Open Then rs.Close()
        rs.Dispose()
    End Sub

    Public Sub DisposeSema(ByVal sem As Renlarex.Core.MultiUser.Semaphore)
        If sem IsNot Nothing Then sem.Dispose()
    End Sub

End Module
