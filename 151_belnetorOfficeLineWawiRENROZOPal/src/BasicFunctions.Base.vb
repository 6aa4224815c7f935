' The pallet helpers of 019 (GetPalettenManager, GetNextPalettennummer, Transporteinheit*) and, through it, those of
' 131 and 011 (AppDate, ManJahr, Message_MessageBox ...) that the label jobs reach through this class, as 019's
' BasicFunctions reaches 131's.
Partial Public Class BasicFunctions
    Inherits belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions

End Class
