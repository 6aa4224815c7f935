' Order records (Bestellung: EDI_Best*) that clsMain holds in its WithEvents fields and receives through
' SatzBest*; no folder holds the namespace and no member of them is read or written, so they carry none.
Imports System.Runtime.InteropServices

Namespace Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung

    <ComVisible(False)>
    Public Class EDI_Best0
    End Class

    <ComVisible(False)>
    Public Class EDI_Best50
    End Class

    <ComVisible(False)>
    Public Class EDI_Best110
    End Class

    <ComVisible(False)>
    Public Class EDI_Best115
    End Class

    <ComVisible(False)>
    Public Class EDI_Best120
    End Class

    <ComVisible(False)>
    Public Class EDI_Best130
    End Class

    <ComVisible(False)>
    Public Class EDI_Best190
    End Class

    <ComVisible(False)>
    Public Class EDI_Best290
    End Class

    <ComVisible(False)>
    Public Class EDI_BestPos
    End Class

    <ComVisible(False)>
    Public Class EDI_BestPosText
    End Class

End Namespace
