' The rest of 173's BasicFunctions: the traceability helpers its callers reach as BasicFunctions.X (GetChargenTan,
' PaletteGUID2Key, ReplaceBezRueckverfolgbarkeitPlatzhalter, shifts ...) are those of 131's Basic.BasicFunctions.
Partial Public Class BasicFunctions
    Inherits belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions
End Class
