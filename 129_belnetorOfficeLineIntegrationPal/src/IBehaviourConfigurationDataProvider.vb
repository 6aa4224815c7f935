Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Creates the pallet behaviour for a tracking event and its action code (implemented by the pallet module's
''' BehaviourConfigurationDataProvider, which the PalettenIntegrationFactory of 015 and 108 creates by name).
''' </summary>
Public Interface IBehaviourConfigurationDataProvider
    Function Create(man As Mandant, eventType As TrackingEventType, actionKennzeichen As String, errors As ApplicationStateInfo, actionKennzeichenZiel As String) As BehaviorConfiguration
End Interface
