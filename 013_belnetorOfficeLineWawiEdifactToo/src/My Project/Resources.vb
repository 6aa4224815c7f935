' The texts of My.Resources.Resources that the frame-contract assignment (RahmenvertragsHelper) formats; the
' resource file of the project is not part of the first commit.
Namespace My.Resources
    Friend Class Resources
        Friend Shared ReadOnly Property WarningRAVUeberbuchung As String = "Artikel {0}: die Menge übersteigt die offene Menge des Rahmenvertrags {1}; keine automatische Zuordnung."
        Friend Shared ReadOnly Property WarningRAVOhneMenge As String = "Artikel {0}: Position ohne Menge, kein Rahmenvertrag zugeordnet."
        Friend Shared ReadOnly Property WarningRAVManuell As String = "Artikel {0}: mehrere Rahmenverträge möglich ({1}); bitte manuell zuordnen."
        Friend Shared ReadOnly Property WarningRAVBeendet As String = "Artikel {0}: Rahmenvertrag {1} ist beendet."
        Friend Shared ReadOnly Property WarningRAVZeitraum As String = "Artikel {0}: Rahmenvertrag {1} gilt nicht zum Liefertermin."
    End Class
End Namespace
