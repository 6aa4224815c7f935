' The coclass interface of the type library (obvetorIEdifactTools90.clsMain, here abaIEdifactTools90 as the folder
' names it): _clsMain, which the COM class of 116 implements.
Namespace abaIEdifactTools90
    Public Interface clsMain
        Inherits _clsMain
    End Interface
End Namespace
