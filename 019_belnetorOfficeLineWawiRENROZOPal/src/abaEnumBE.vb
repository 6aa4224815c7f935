' The pallet module's capture kind of a document line (abaEnumBE.BelegErfassungsartPos), named by
' PalPosReferenceDataProvider and defined by no folder. Numbers are those of Tools.Erfassungsart, which
' BelegPosition.Erfassungsart holds: an outgoing line is a sales line.
Public Class abaEnumBE

    Public Enum BelegErfassungsartPos
        Ausgang = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf
    End Enum

End Class
