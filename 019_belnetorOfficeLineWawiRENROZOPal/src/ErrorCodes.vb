''' <summary>
''' Groups public integer error code constants under one shared class.
''' </summary>
Public Class ErrorCodes
    Public Const ObjectNotInited As Integer = 1000
End Class
