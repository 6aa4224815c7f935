' The rental enums and document field names (belnetor.OfficeLine.Wawi.Verleihung.abaEnum), which no folder of the
' first commit declares. VerleihWirkung has the numbers of 186's EnumVerleihung.VerleihWirkung.
Namespace abaEnum

    Public Enum VerleihWirkung As Short
        None = 0
        Verleihung = 1
        Ruecknahme = 2
    End Enum

    Public Module VerleihFelder
        ''' <summary>User field of a document: the rental job written for it.</summary>
        Public Const FIELD_VERLEIH_JOB_ID As String = "USER_VerleihJobID"
        ''' <summary>User field of a document position: its rental movement (abaVerleihbuchungen.ID).</summary>
        Public Const FIELD_VERLEIH_BUCHUNG_ID As String = "USER_VerleihBuchungID"
    End Module

End Namespace
