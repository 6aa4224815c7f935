' Holds module-wide shared state: two batch runs that start as Nothing and a string-keyed
' dictionary of stock-position collections that exists from load.
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Module Globals
    Public RueckmeldungenBatchlauf As Batchlauf
    Public LagerbuchungBatchlauf As LagerbuchungBatchlauf
    Public LagerPositionCollection As New Dictionary(Of String, LagerPositionCollection)
End Module
