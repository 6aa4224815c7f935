''' <summary>
''' Holds Int16 resource IDs and LoadResString, which reads the resource named "str" plus the ID, so
''' 1101 reads "str1101", and returns Nothing when no such entry exists.
''' </summary>
Module NLSConst
    Public Const ErrVarianteProduktion As Int16 = 5101 : Public Const NLS_ErrVarianteProduktion As Int16 = 1101
    Function LoadResString(ByVal id As Int16) As String
        Return My.Resources.ResourceManager.GetString("str" & CStr(id))
    End Function
    Public Const NLS_AppTitle As Int16 = 1000
End Module
