''' <summary>Numbers of the questions (MessageBoxEventArgs.MessageNumber) the pallet manager asks and answers. The stock
''' engine's questions carry the numbers 032's LagerbuchungProvider answers the same way (41034, 42700, 42703 yes; 41183,
''' 41184 no); the two of the pallet manager's own are our own numbers.</summary>
Public Enum MessageId
    Delete_JobMemo_Lagerplatz = 41034
    Delete_Lagerplatzbuchung_Check = 42700
    Check_Target_Charge_Chargen_must_be = 42703
    Check_Target_Charge_Belegeditierung_Lagerbuchungsgrund = 41183
    Check_Target_Charge_Belegeditierung_historische_Lagerbuchung = 41184
    Target_PraeInventur = 19001
    Echt_Paletten_Abgang = 19002
End Enum
