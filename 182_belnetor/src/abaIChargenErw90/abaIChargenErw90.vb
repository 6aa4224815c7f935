' The COM type library abaIChargenErw90 (batch records of 138 for COM clients): the interface ChargenItem that
' belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem implements and 182's ChargenFunctions takes and returns
' (the member it reads).
Namespace abaIChargenErw90
    Public Interface _ChargenItem
        ReadOnly Property sCharge() As String
    End Interface
    Public Interface ChargenItem
        Inherits _ChargenItem
    End Interface
End Namespace
