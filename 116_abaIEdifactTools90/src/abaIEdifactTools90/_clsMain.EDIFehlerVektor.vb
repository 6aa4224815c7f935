' The member of the COM interface that the class of 116 implements and this folder's _clsMain lacks (another version of
' the type library): the EDIFACT error vector of the EDIFACT tools.
Namespace abaIEdifactTools90
    Partial Public Interface _clsMain
        Property EDIFehlerVektor(nindex As Int16) As Integer
    End Interface
End Namespace
