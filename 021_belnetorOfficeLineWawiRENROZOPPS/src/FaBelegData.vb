' Helpers for production order documents. One follows predecessor links in the positions table up
' to the topmost document id, and the other walks a Beleg's parent chain to its root while
' counting levels.
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Engine

Public Class FaBelegData
    ''' <summary>
    ''' Each step finds a position whose BelIDNachfolger is the current id and recurses on that
    ''' position's BelId. A lookup result of 0 means no predecessor, so the current id is returned.
    ''' </summary>
    Public Shared Function GetHauptBelegId(ByVal man As Mandant, ByVal faBelId As Integer) As Integer
        Dim where As String = $"Mandant = {man.Id} AND BelIDNachfolger = {faBelId}"
        Dim hBelegId As Integer = man.MainDevice.Lookup.GetInt32("BelId", "ELBELORPpsFaBelegePositionen", where, 0)
        If hBelegId = 0 Then
            Return faBelId
        Else
            Return GetHauptBelegId(man, hBelegId)
        End If
    End Function

    ''' <summary>
    ''' ebeneFaBeleg is incremented and never reset, so it ends as the caller's start value plus the
    ''' depth. Starting at 0 with a parent and a grandparent returns the grandparent and leaves 2.
    ''' </summary>
    Public Shared Function InitFaStruktur(man As Mandant, faBeleg As Beleg, ByRef ebeneFaBeleg As Int16) As Beleg
        'Ebenen-Index ermitteln
        Dim verursacherHandle As Integer = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Tools.VerursacherHandleGet(man, faBeleg.BelegHandle, True)

        'Ohne geladene Elternstruktur den Beleg samt Struktur neu laden
        If faBeleg.ParentBeleg Is Nothing And Not faBeleg.BelegHandle = verursacherHandle Then
            faBeleg.Load(faBeleg.BelegHandle, True, True)
        End If

        'Ebenen-Index Schleife
        Dim hBeleg As Beleg = faBeleg
        Do While Not hBeleg.ParentBeleg Is Nothing
            ebeneFaBeleg += 1
            hBeleg = hBeleg.ParentBeleg
        Loop

        Return hBeleg
    End Function

End Class
