''' <summary>
''' Message box answers, numbered like the Windows MsgBox results 1 to 7.
''' </summary>
Public Enum MessageBoxResultEnum
    None = 0
    Ok = 1
    Cancel = 2
    Abort = 3
    Retry = 4
    Ignore = 5
    Yes = 6
    No = 7
End Enum
