''' <summary>
''' Numbers the merchandise areas whose period locks are checked.
''' </summary>
Module basConst

    Public Enum velveNexBereich As Integer
        WawiBereichEkVk = 1
        WawiBereichLager = 2
        WawiBereichPps = 3
    End Enum

End Module
