''' <summary>
''' Message box icons, valued like the Windows MsgBox icon flags 16 to 64.
''' </summary>
Public Enum MessageBoxIconsEnum
    None = 0
    CriticalMess = 16
    WarningQuery = 32
    WarningMess = 48
    InfoMess = 64
End Enum
