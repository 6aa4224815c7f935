' Builds the pallet-handling objects of the Wawi layer by type name at runtime and hands them out
' through the Integration.Paletten interfaces. Every factory method passes a type string and a
' constructor argument array to ObjectFactory, turns a Nothing result into an OfficeLineException
' and rethrows any failure unchanged. CreatePalettenManager first obtains a BehaviorConfiguration
' through a newly created configuration data provider and then passes it to the manager's
' constructor. Nothing is cached, so each call creates new instances.
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports System.Windows.Forms
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration

Public Class PalettenIntegrationFactory

#Region "IPalettenManager"

    ''' <summary>
    ''' Erstellt den IPalettenManager.
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="eventType">EventType</param>
    ''' <param name="actionKennzeichen">Kennzeichen des actions.</param>
    ''' <param name="actionKennzeichenZiel">Kennzeichen des Zielbereiches für die Lagerumbuchung </param>
    ''' <param name="errors">Ergebniscombiner</param>
    ''' <returns>IPalettenManager</returns>
    ''' <remarks></remarks>
    Public Shared Function CreatePalettenManager(ByVal man As Mandant, ByVal eventType As Integration.TrackingEventType, ByVal actionKennzeichen As String, ByVal actionKennzeichenZiel As String, ByVal errors As ApplicationStateInfo, ByVal verursacheTyp As TrackingEventType, ByVal verursacheTypDetaliert As String, ByVal verursacheId As Long, ByVal mashineId As String, ByVal silentMode As Boolean) As Integration.Paletten.IPalettenManager
        Dim oPalettenManager As Object = Nothing
        Dim pManager As Paletten.IPalettenManager


        ' The configuration is built before the manager because the manager constructor takes it
        ' as its second argument. eventType and both action codes reach the manager only through
        ' this configuration.
        Dim Configuration As Integration.Paletten.BehaviorConfiguration

        ' The implementing type is named only by this string, so renaming or moving it in the Wawi
        ' assembly fails here at runtime, not at compile time.
        Dim methode As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenManager"

        Try
            ' Mind the argument order: actionKennzeichenZiel comes last in CreateBehaviourConfig
            ' but before errors here, and both action codes are strings, so swapping them would
            ' still compile.
            Configuration = CreateBehaviourConfig(man, eventType, actionKennzeichen, errors, actionKennzeichenZiel)

            ' The array order must match the target constructor's parameters exactly.
            ' verursacheTyp is a TrackingEventType separate from eventType, and it goes to the
            ' constructor, not to the configuration.
            oPalettenManager = ObjectFactory.Create(methode, New Object() {man, Configuration, verursacheTyp, verursacheTypDetaliert, verursacheId, mashineId, silentMode})

            If oPalettenManager Is Nothing Then
                Throw New OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")
            Else
                ' An object of the wrong type makes CType throw InvalidCastException, which the
                ' Catch block rethrows like any other failure.
                pManager = CType(oPalettenManager, Paletten.IPalettenManager)
                If pManager Is Nothing Then
                    Throw New OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")
                End If
            End If

            Return pManager

        Catch ex As Exception
            pManager = Nothing
            oPalettenManager = Nothing

            ' Throw without an operand keeps the original exception and its stack trace, so the
            ' caller sees the real cause from ObjectFactory or from the configuration provider.
            Throw

        End Try


    End Function

#End Region

    ''' <summary>
    ''' Creates the import manager the same way, but without a behaviour configuration. The
    ''' constructor receives man, errors and silentMode in that order.
    ''' </summary>
    Public Shared Function CreatePalettenManagerImport(ByVal man As Mandant, ByVal errors As ApplicationStateInfo, ByVal silentMode As Boolean) As Integration.Paletten.IPalettenManagerImport
        Dim oPalettenManagerImport As Object = Nothing
        Dim pManagerImport As Paletten.IPalettenManagerImport

        Dim methode As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenManagerImport"

        Try

            oPalettenManagerImport = ObjectFactory.Create(methode, New Object() {man, errors, silentMode})

            If oPalettenManagerImport Is Nothing Then
                Throw New OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")
            Else
                pManagerImport = CType(oPalettenManagerImport, Paletten.IPalettenManagerImport)
                If pManagerImport Is Nothing Then
                    Throw New OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")
                End If
            End If

            Return pManagerImport

        Catch ex As Exception
            pManagerImport = Nothing
            oPalettenManagerImport = Nothing

            Throw

        End Try


    End Function


#Region "IPalettenDataProvider"

    ''' <summary>
    ''' Erstellt den DataProvider.
    ''' </summary>
    ''' <returns>IPalettenDataProvider</returns>
    ''' <remarks></remarks>
    Public Shared Function CreatePalettenDataProvider() As Integration.Paletten.IPalettenDataProvider
        Dim oPalettenDataProvider As Object = Nothing
        Dim DataProvider As Integration.Paletten.IPalettenDataProvider = Nothing

        Dim methode As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenDataProvider"

        Try

            ' An empty argument array selects a constructor without parameters.
            oPalettenDataProvider = ObjectFactory.Create(methode, New Object() {})

            If oPalettenDataProvider Is Nothing Then
                Throw New OfficeLineException("DataProvider der Palette initialisieren fehlgeschlagen.")
            End If

            ' An object of the wrong type throws InvalidCastException here, and the Catch block
            ' rethrows it. The cast value is returned only after the Try block completes.
            DataProvider = CType(oPalettenDataProvider, Integration.Paletten.IPalettenDataProvider)


        Catch ex As Exception
            DataProvider = Nothing
            oPalettenDataProvider = Nothing

            Throw

        End Try

        Return DataProvider


    End Function

#End Region

#Region "BehaviourConfigurationDataProvider"

    ''' <summary>
    ''' Erstellt die BehaviourConfiguration-Einstellungen.
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="eventType">EventType</param>
    ''' <param name="actionKennzeichen">Kennzeichen des actions.</param>
    ''' <param name="actionKennzeichenZiel">Kennzeichen des Zielbereiches für die Lagerumbuchung </param>
    ''' <param name="errors">Ergebniscombiner</param>
    ''' <returns>BehaviorConfiguration</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateBehaviourConfig(ByVal man As Mandant, ByVal eventType As Integration.TrackingEventType, ByVal actionKennzeichen As String, ByVal errors As ApplicationStateInfo, ByVal actionKennzeichenZiel As String) As Integration.Paletten.BehaviorConfiguration
        Dim DataProvider As Integration.Paletten.IBehaviourConfigurationDataProvider = Nothing
        ' A new configuration data provider is created on every call. If its creation fails, the
        ' exception propagates directly because this method has no handler of its own.
        DataProvider = CreateBehaviourConfigDataProvider()
        ' Arguments are forwarded in this method's own order, with errors before
        ' actionKennzeichenZiel.
        Dim oConfiguration As Paletten.BehaviorConfiguration = DataProvider.Create(man, eventType, actionKennzeichen, errors, actionKennzeichenZiel)
        DataProvider = Nothing
        Return oConfiguration
    End Function

    ''' <summary>
    ''' Erstellt den BehaviourConfiguration-DataProvider im Wawi-Layer.
    ''' </summary>
    ''' <returns>IBehaviourConfigurationDataProvider</returns>
    ''' <remarks></remarks>
    Private Shared Function CreateBehaviourConfigDataProvider() As Integration.Paletten.IBehaviourConfigurationDataProvider
        Dim oPalettenDataProvider As Object = Nothing
        Dim DataProvider As Integration.Paletten.IBehaviourConfigurationDataProvider = Nothing

        Dim methode As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BehaviourConfigurationDataProvider"

        Try

            ' Runtime creation works as for the other providers, with a parameterless constructor.
            ' A Nothing result becomes an OfficeLineException with its own message, so the
            ' failures can be told apart.
            oPalettenDataProvider = ObjectFactory.Create(methode, New Object() {})

            If oPalettenDataProvider Is Nothing Then
                Throw New OfficeLineException("DataProvider der BehaviourConfiguration initialisieren fehlgeschlagen.")
            End If

            DataProvider = CType(oPalettenDataProvider, Integration.Paletten.IBehaviourConfigurationDataProvider)


        Catch ex As Exception
            DataProvider = Nothing
            oPalettenDataProvider = Nothing

            Throw

        End Try

        Return DataProvider


    End Function


#End Region
    ''' <summary>
    ''' Erstellt den IPalPosReferenceDataProvider im Wawi-Layer.
    ''' </summary>
    ''' <returns>IPalPosReferenceDataProvider</returns>
    ''' <remarks></remarks>
    Public Shared Function CreatePalPosReferenceDataProvider() As Integration.Paletten.IPalPosReferenceDataProvider
        Dim oPalPosReferenceDataProvider As Object = Nothing
        Dim DataProvider As Integration.Paletten.IPalPosReferenceDataProvider = Nothing

        Dim methode As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalPosReferenceDataProvider"

        Try

            ' Creates the position reference provider with no constructor arguments. A Nothing
            ' result or a wrong type ends in an exception, never in a Nothing return.
            oPalPosReferenceDataProvider = ObjectFactory.Create(methode, New Object() {})

            If oPalPosReferenceDataProvider Is Nothing Then
                Throw New OfficeLineException("PalPosReferenceDataProvider initialisieren fehlgeschlagen.")
            End If

            DataProvider = CType(oPalPosReferenceDataProvider, Integration.Paletten.IPalPosReferenceDataProvider)


        Catch ex As Exception
            DataProvider = Nothing
            oPalPosReferenceDataProvider = Nothing

            Throw

        End Try

        Return DataProvider

    End Function
End Class
