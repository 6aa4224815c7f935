' Holds one public string constant, usable unqualified because Module members are promoted.
Imports Renlarex.OfficeLine.Data

Public Module UserFieldsGruppen
    Public Const UserModusRetrogradBuchen As String = "USER_ModusRetrogradBuchen"

End Module
