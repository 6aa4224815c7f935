' The lock state of a production order as 021's BasicFunctions.GetFertigungsauftragSperrstatus gives it (SperrStatus,
' named by the rough plan's data provider), which no folder defines: 0 is not locked.
Public Enum SperrStatus As Short
    NichtGesperrt = 0
End Enum
