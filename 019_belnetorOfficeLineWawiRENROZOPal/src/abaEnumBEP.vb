' The pallet module's capture kind of a parts-list line (abaEnumBEP.BelegErfassungsartPos), named by
' PalPosReferenceDataProvider and defined by no folder. Numbers are those of Tools.Erfassungsart, which
' BelegStueckliste.Erfassungsart holds: an outgoing line is a sales line.
Public Class abaEnumBEP

    Public Enum BelegErfassungsartPos
        Ausgang = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf
    End Enum

End Class
