' Copies one serial number entry, taking only its Seriennummer, into a new SeriennummernEintrag.
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class SerienNummerExtensions

  Public Shared Function Clone(serNr As SeriennummernEintrag) As SeriennummernEintrag
    Dim newSerNr As New SeriennummernEintrag()
    newSerNr.Seriennummer = serNr.Seriennummer
    Return newSerNr
  End Function


End Class
