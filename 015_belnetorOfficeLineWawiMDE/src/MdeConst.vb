''' <summary>
''' The numbered texts of the MDE release (resources "str" plus the number, as in My.Resources).
''' </summary>
Public Module MdeConst

    Public Function LoadResString(ByVal id As Integer) As String
        Return My.Resources.ResourceManager.GetString("str" & CStr(id))
    End Function

End Module
