' The helpers of 131 and 011 (GetPalettenTan, ManJahr, AppDate, LogError ...) that 019's callers reach through its own
' BasicFunctions, as 131's BasicFunctions passes on those of 011.
Partial Public Class BasicFunctions
    Inherits belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions

End Class
