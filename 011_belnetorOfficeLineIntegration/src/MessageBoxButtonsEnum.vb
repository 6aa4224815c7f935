''' <summary>
''' Message box button sets, numbered like the Windows MsgBox button styles 0 to 5.
''' </summary>
Public Enum MessageBoxButtonsEnum
    Ok = 0
    OkCancel = 1
    AbortRetryIgnore = 2
    YesNoCancel = 3
    YesNo = 4
    RetryCancel = 5
End Enum
