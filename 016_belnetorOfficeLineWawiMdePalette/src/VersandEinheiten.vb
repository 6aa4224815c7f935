''' <summary>
''' The quantity kinds a capture position's MengeArt holds (the numbers of MdeEnum.MDE_MENGEART):
''' VE the sales unit, VPE the packing unit, ME the storage unit.
''' </summary>
Public NotInheritable Class VersandEinheiten

    Public Enum Art As Short
        VE = 1
        VPE = 2
        [ME] = 3
    End Enum

End Class
