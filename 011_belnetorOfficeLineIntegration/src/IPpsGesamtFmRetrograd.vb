' Declares a component that takes a Mandant through Create, then handles one production order
' identified by its document ID through ProcessGesamtFertigMeldung, with flags for including
' sub-assemblies and for finishing the order, and exposes the problems it collected through
' Errors.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Ressourcenliste
Imports Renlarex.OfficeLine.Wawi.LagerBasic
Imports Renlarex.OfficeLine.Pps.Rueckmeldung
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Data.Entities.Main

Public Interface IPpsGesamtFmRetrograd

    Sub Create(ByVal man As Mandant)

    ReadOnly Property Errors As ApplicationStateInfo

    Sub ProcessGesamtFertigMeldung(ByVal faBelID As Int32, ByVal mitUnterbaugruppen As Boolean, ByVal faBeenden As Boolean)

End Interface
