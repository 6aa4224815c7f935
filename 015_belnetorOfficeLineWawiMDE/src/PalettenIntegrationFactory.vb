' Creates pallet-handling objects from the separate RENROZO pallet assembly by late binding: each
' method hands an "assembly, type" string to ObjectFactory, casts the result to a Paletten
' integration interface, and then returns it or asks it for a further object.
' CreatePalettenManager first builds a BehaviorConfiguration through CreateBehaviourConfig and its
' data provider, then passes it to the new manager. The SetPalettenManager overloads and the
' tracking-data lookup call static methods by name through ObjectFactory.ExecuteStaticMethod. All
' members are Shared and keep no state, so each call creates fresh helper objects; failures reach
' the caller as OfficeLineException or as the rethrown original.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.Sage100.Integration.Data
Imports Renlarex.OfficeLine.Engine

Public Class PalettenIntegrationFactory

#Region "Methods"

    ''' <summary>
    ''' Builds the BehaviorConfiguration from eventType and the two action codes, then has
    ''' ObjectFactory create the PalettenManager with that configuration plus the causer type,
    ''' detailed type, id, machine id and silent flag. eventType only shapes the configuration,
    ''' while verursacheTyp goes to the manager itself; errors is used only to build the
    ''' configuration.
    ''' </summary>
    Public Shared Function CreatePalettenManager(ByVal man As Mandant, ByVal eventType As belnetor.OfficeLine.Integration.TrackingEventType, ByVal actionKennzeichen As String, ByVal actionKennzeichenZiel As String,
                                                 ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo,
                                                 ByVal verursacheTyp As Integration.TrackingEventType,
                                                 ByVal verursacheTypDetaliert As String, ByVal verursacheId As Long,
                                                 ByVal mashineId As String, ByVal silentMode As Boolean) As IPalettenManager

        Dim manager As IPalettenManager
        Dim config As BehaviorConfiguration
        ' Every method here except RenrozoPalettenTrackingDataGetFirstZugangMenge names this
        ' same pallet assembly, so keep all those strings in step when it is renamed.
        Dim assemblyName As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenManager"
        Dim oInstance As Object = Nothing

        Try
            ' CreateBehaviourConfig takes errors before actionKennzeichenZiel, the reverse of this
            ' method's own parameter order; the call already matches that order, so keep the two
            ' in line when editing either signature.
            config = CreateBehaviourConfig(man, eventType, actionKennzeichen, errors, actionKennzeichenZiel)
            ' Only the Mandant, the configuration and the causer details follow the type string;
            ' eventType and the action codes reach the manager solely through config.
            oInstance = belnetor.OfficeLine.Integration.ObjectFactory.Create(assemblyName, man, config, verursacheTyp, verursacheTypDetaliert, verursacheId, mashineId, silentMode)

            If oInstance Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")
            End If

            ' An instance that does not implement IPalettenManager makes CType throw
            ' InvalidCastException here, which the Catch below passes on unchanged.
            manager = CType(oInstance, IPalettenManager)
            If manager Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("PalettenManager initialisieren fehlgeschlagen.")
            End If

            Return manager

        Catch ex As Exception
            manager = Nothing
            oInstance = Nothing
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Inventory variant: no BehaviorConfiguration is built, and the count list id is passed
    ''' straight to ObjectFactory together with the causer type, detailed type, id, machine id and
    ''' silent flag. The result must implement IPalettenManagerInventur, or the cast throws.
    ''' </summary>
    Public Shared Function CreatePalettenManagerInventur(ByVal man As Mandant, ByVal zaehlListeId As Integer, ByVal verursacherTyp As Integration.TrackingEventType, ByVal verursacherTypDetailiert As String, ByVal verursacherId As Long, ByVal machineId As String, ByVal silentMode As Boolean) As IPalettenManagerInventur
        Dim palettenManager As IPalettenManagerInventur
        Dim oInstance As Object = Nothing
        Dim assemblyName As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenManagerInventur"

        Try

            oInstance = belnetor.OfficeLine.Integration.ObjectFactory.Create(assemblyName, man, zaehlListeId, verursacherTyp, verursacherTypDetailiert, verursacherId, machineId, silentMode)
            If oInstance Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("PalettenManagerInventur initialisieren fehlgeschlagen.")
            End If

            palettenManager = CType(oInstance, IPalettenManagerInventur)
            If palettenManager Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("PalettenManagerInventur initialisieren fehlgeschlagen.")
            End If

            Return palettenManager
        Catch ex As Exception
            palettenManager = Nothing
            oInstance = Nothing
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates a new BasicFunctions instance with no constructor arguments on every call and lets
    ''' it look up the load-carrier container for the given Beleg.
    ''' </summary>
    Public Shared Function GetLadungstraegerContainer(ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As ILadungstraegerContainer
        Dim oInstance As Object = Nothing
        Dim oBasicFunction As IBasicFunctions = Nothing

        Dim oLadungstraegerContainer As ILadungstraegerContainer = Nothing

        ' get object types
        Dim clsBasicFunc As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions"
        Try

            oInstance = belnetor.OfficeLine.Integration.ObjectFactory.Create(clsBasicFunc)
            If oInstance Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("LadungstraegerContainer initialisieren fehlgeschlagen.")
            End If

            oBasicFunction = CType(oInstance, belnetor.OfficeLine.Integration.Paletten.IBasicFunctions)
            If oBasicFunction Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("LadungstraegerContainer initialisieren fehlgeschlagen.")
            End If

            ' Whatever BasicFunctions returns, including Nothing, goes to the caller unchecked;
            ' only the creation and casting of the helper raise OfficeLineException.
            oLadungstraegerContainer = oBasicFunction.GetLadungstraegerContainer(beleg)

            Return oLadungstraegerContainer

        Catch ex As Exception
            oBasicFunction = Nothing
            oInstance = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The three SetPalettenManager overloads differ only in the target object and in the name of
    ''' the static method they call on BasicFunctions. That name is matched at run time, so renaming
    ''' SetPalettenManager2Rueckmeldung in the pallet assembly breaks this call only when it
    ''' executes.
    ''' </summary>
    Public Shared Sub SetPalettenManager(ByVal palettenManager As IPalettenManager, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
        Try
            ' PJ 14966 - "Wrapper" zwischen WAWI und Paletten (MDE_Higher.clsFunctions)
            ' die Befüllung der PalettenTrackingDaten muss zentral im X_ABF von Paletten.PalettenManager
            ' und X_BBF von Paletten.PalettenTrackingDaten, muss das zustätzllche Attribut eingerichtet werden

            ' der Aufrutt muss mit InvokeMember erfolgen
            Dim clsBasicFunc As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions"

            ' Any return value of the static method is discarded, and exceptions from it propagate
            ' to the caller.
            belnetor.OfficeLine.Integration.ObjectFactory.ExecuteStaticMethod(clsBasicFunc, "SetPalettenManager2Rueckmeldung", palettenManager, rueckmeldung)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Attaches the manager to a Beleg through the static SetPalettenManager2Beleg, which is
    ''' likewise resolved by name at run time.
    ''' </summary>
    Public Shared Sub SetPalettenManager(ByVal palettenManager As IPalettenManager, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
        Try

            ' der Aufrutt muss mit InvokeMember erfolgen
            Dim clsBasicFunc As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions"

            belnetor.OfficeLine.Integration.ObjectFactory.ExecuteStaticMethod(clsBasicFunc, "SetPalettenManager2Beleg", palettenManager, beleg)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Attaches the manager to a storage-location booking through the static
    ''' SetPalettenManager2Lagerbuchung, resolved by name at run time.
    ''' </summary>
    Public Shared Sub SetPalettenManager(ByVal palettenManager As IPalettenManager, ByVal lagerBuchung As belnetor.OfficeLine.Integration.belnetorLagerplatzBuchung)
        Try

            ' der Aufrutt muss mit InvokeMember erfolgen
            Dim clsBasicFunc As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions"

            belnetor.OfficeLine.Integration.ObjectFactory.ExecuteStaticMethod(clsBasicFunc, "SetPalettenManager2Lagerbuchung", palettenManager, lagerBuchung)

        Catch ex As Exception
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Obtains the manager belonging to an existing Beleg through
    ''' BasicFunctions.GetPalettenManager4AbfBeleg instead of constructing one, so no
    ''' BehaviorConfiguration is built here; the Mandant is handed through for that lookup.
    ''' </summary>
    Public Shared Function GetPalettenManager(ByVal man As Mandant, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As IPalettenManager
        Dim oInstance As Object = Nothing
        Dim oPalettenFunctions As IBasicFunctions = Nothing

        Dim palettenManager As IPalettenManager = Nothing

        ' get object types
        Dim clsBasicFunc As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions"
        Try

            oInstance = belnetor.OfficeLine.Integration.ObjectFactory.Create(clsBasicFunc)
            If oInstance Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Palettenmanager initialisieren fehlgeschlagen.")
            End If

            oPalettenFunctions = CType(oInstance, belnetor.OfficeLine.Integration.Paletten.IBasicFunctions)
            If oPalettenFunctions Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Palettenmanager initialisieren fehlgeschlagen.")
            End If

            ' The returned manager, possibly Nothing, is passed on without a check.
            palettenManager = oPalettenFunctions.GetPalettenManager4AbfBeleg(man, beleg)

            Return palettenManager

        Catch ex As Exception
            oPalettenFunctions = Nothing
            oInstance = Nothing
            Throw
        End Try
    End Function

#End Region

#Region "BehaviourConfiguration"

    ''' <summary>
    ''' Creates the pallet data provider with no constructor arguments and returns it after the Try.
    ''' A Nothing instance raises OfficeLineException, and an incompatible type makes CType throw
    ''' InvalidCastException; both are rethrown to the caller.
    ''' </summary>
    Public Shared Function CreatePalettenDataProvider() As IPalettenDataProvider
        Dim oInstance As Object = Nothing
        Dim dlgPaletten As IPalettenDataProvider = Nothing

        ' get object types
        Dim clsPaletten As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenDataProvider"
        Try
            oInstance = belnetor.OfficeLine.Integration.ObjectFactory.Create(clsPaletten)
            If oInstance Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("DataProvider der Palette initialisieren fehlgeschlagen.")
            End If

            dlgPaletten = CType(oInstance, belnetor.OfficeLine.Integration.Paletten.IPalettenDataProvider)

        Catch ex As Exception
            dlgPaletten = Nothing
            oInstance = Nothing
            Throw
        End Try

        Return dlgPaletten

    End Function

    ''' <summary>
    ''' Creates a fresh BehaviourConfigurationDataProvider on each call and has it build the
    ''' configuration, passing the arguments in the order this method receives them. There is no Try
    ''' block, so exceptions from creating the provider or from Create reach the caller directly.
    ''' </summary>
    Public Shared Function CreateBehaviourConfig(ByVal man As Mandant, ByVal eventType As TrackingEventType, ByVal actionKennzeichen As String,
                                                 ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo,
                                                 ByVal actionKennzeichenZiel As String) As BehaviorConfiguration
        Dim config As BehaviorConfiguration
        Dim bGetConfig As IBehaviourConfigurationDataProvider = Nothing

        bGetConfig = CreateBehaviourConfigDataProvider()

        config = bGetConfig.Create(man, eventType, actionKennzeichen, errors, actionKennzeichenZiel)

        ' free object
        bGetConfig = Nothing

        Return config
    End Function

    ''' <summary>
    ''' Helper for CreateBehaviourConfig. It throws OfficeLineException when ObjectFactory returns
    ''' Nothing and otherwise returns the cast provider, so its caller never receives Nothing.
    ''' </summary>
    Private Shared Function CreateBehaviourConfigDataProvider() As IBehaviourConfigurationDataProvider

        Dim oInstance As Object = Nothing
        Dim oBehaviourConfig As IBehaviourConfigurationDataProvider = Nothing

        ' get object types
        Dim clsBehaviourConfig As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BehaviourConfigurationDataProvider"
        Try
            oInstance = belnetor.OfficeLine.Integration.ObjectFactory.Create(clsBehaviourConfig)
            If oInstance Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("DataProvider der BehaviourConfiguration initialisieren fehlgeschlagen.")
            End If

            oBehaviourConfig = CType(oInstance, belnetor.OfficeLine.Integration.Paletten.IBehaviourConfigurationDataProvider)

        Catch ex As Exception
            oBehaviourConfig = Nothing
            oInstance = Nothing
            Throw
        End Try

        Return oBehaviourConfig

    End Function

#End Region

    ''' <summary>
    ''' Calls the static GetFirstZugangMenge on PalettenTrackingData by name. It hands over the
    ''' Mandant's main-device connection and current transaction, followed by the Mandant id,
    ''' versandeinheit, belegjahr and stId.
    ''' </summary>
    Public Shared Function RenrozoPalettenTrackingDataGetFirstZugangMenge(ByVal man As Mandant, ByVal versandeinheit As Long, ByVal belegjahr As Short, ByVal stId As Integer) As Decimal?
        Dim oInstance As Object = Nothing

        Dim type As String = "belnetor.RENROZO.Paletten, belnetor.RENROZO.Paletten.Data.PalettenTrackingData"
        Dim methodName As String = "GetFirstZugangMenge"
        Try
            oInstance = belnetor.OfficeLine.Integration.ObjectFactory.ExecuteStaticMethod(type, methodName, man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, versandeinheit, belegjahr, stId)
            ' A Nothing result converts to an empty Decimal? rather than to zero, so callers can
            ' tell a missing result apart from 0; a boxed Decimal becomes its value.
            Return CType(oInstance, Decimal?)

        Catch ex As Exception
            oInstance = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates a new BasicFunctions instance and returns, unchanged, the definition list name it
    ''' gives for garritixListId. Creation or cast failures raise OfficeLineException or
    ''' InvalidCastException, and both are rethrown.
    ''' </summary>
    Public Shared Function GetDefinitionListname(ByVal garritixListId As abaEnum.abaGarritixListId) As String
        Dim oInstance As Object = Nothing
        Dim oBasicFunction As IBasicFunctions = Nothing
        Dim result As String = ""
        Dim clsBasicFunc As String = "belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions"

        Try

            oInstance = belnetor.OfficeLine.Integration.ObjectFactory.Create(clsBasicFunc)
            If oInstance Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Paletten.BasicFunctions initialisieren fehlgeschlagen.")
            End If

            oBasicFunction = CType(oInstance, belnetor.OfficeLine.Integration.Paletten.IBasicFunctions)
            If oBasicFunction Is Nothing Then
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Paletten.BasicFunctions initialisieren fehlgeschlagen.")
            End If

            result = oBasicFunction.GetDefinitionListname(garritixListId)
            Return result

        Catch ex As Exception
            oBasicFunction = Nothing
            oInstance = Nothing
            Throw
        End Try
    End Function

End Class
