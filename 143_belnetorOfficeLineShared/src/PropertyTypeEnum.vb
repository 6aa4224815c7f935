' Passed as the Int16 Typ column of abaEigenschaften and by name in cache keys.
#Region "Global Property Manager"

Public Enum PropertyTypeEnum
    Allgemein = 0
    MDE = 1
    ClientComputer = 2
    Benutzer = 3
    RVB = 4
    PlatzManagement = 5
End Enum

#End Region
