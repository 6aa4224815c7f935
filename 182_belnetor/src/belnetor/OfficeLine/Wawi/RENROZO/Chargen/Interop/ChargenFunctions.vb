' Exposes the batch (Charge) engine to COM clients by translating every call between the COM
' interop types and the .NET engine class
' belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions. Each method follows the same path:
' string arguments go through COMInteropHelper.HandleString, COM wrappers such as Mandant,
' ErrorCollection and ChargenItem are unwrapped with GetRealObject, and the engine's Shared method
' is called with the unwrapped values. Results come back either as plain values or re-wrapped in
' new interop objects. The only instance state is the engine object held in _realObject, whose
' events are re-raised to COM subscribers. No method depends on another having been called first.
Imports System.Runtime.InteropServices
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.COMInteropHelper
Imports obdeDor
Imports abaIChargenErw90
Imports draroRel

Imports OLSysIInterop90
Imports Renlarex.OfficeLine.Interop90
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine

Imports System.Runtime.CompilerServices
Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop
''' <summary>
''' ProgId, Guid and the two interface attributes form the COM identity that registered clients bind
''' to, so changing any of them breaks existing callers. ClassInterfaceType.None exposes only the
''' implemented obdeDor interfaces. _ChargenFunctions is the default interface and
''' __ChargenFunctions is the event source.
''' </summary>
<ProgId("obdeDor.ChargenFunctions")> _
<ComDefaultInterface(GetType(obdeDor._ChargenFunctions))> _
<ComSourceInterfaces(GetType(obdeDor.__ChargenFunctions))> _
<Guid("daaccd95-86fa-4a88-82e5-016f02889af8")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class ChargenFunctions
    Implements obdeDor.ChargenFunctions

    ''' <summary>
    ''' Engine instance whose events are forwarded to COM. Every engine method below is called
    ''' through the type name, so they are Shared and never touch this field. The field exists for
    ''' event sourcing and for GetRealObject. Because it is declared WithEvents, assigning it
    ''' connects the Handles clauses further down, and assigning a different object would move those
    ''' subscriptions to it.
    ''' </summary>
    Private WithEvents _realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions

    ''' <summary>
    ''' Parameterless constructor used when a COM client creates the class through its ProgId. COM
    ''' activation needs a public constructor without arguments. It builds a fresh engine so that
    ''' events have a source from the start.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Assigning the WithEvents field here attaches the five event handlers to the new engine.
        Me._realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions
    End Sub

    ''' <summary>
    ''' Wraps an existing engine object instead of creating one. Events raised by that object then
    ''' reach this wrapper's COM subscribers. The argument is stored as given, and a Nothing
    ''' argument would leave the wrapper with no event source.
    ''' </summary>
    Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions)
        MyBase.New()
        Me._realObject = realObject
    End Sub

    ''' <summary>
    ''' Returns the same engine instance that the event handlers listen to. .NET code holding the
    ''' COM wrapper can use it to reach the engine directly.
    ''' </summary>
    Public Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions
        Return Me._realObject
    End Function

#Region "Ereignisse hier auslösen"

    ''' <summary>
    ''' Public event raised to subscribers when the engine starts a progress meter. It carries the
    ''' caption text and the count as separate arguments, because COM sinks receive flat parameters
    ''' rather than an EventArgs object.
    ''' </summary>
    Public Event MeterInit(ByVal sText As String, ByVal lCount As Integer)
    ''' <summary>
    ''' Satisfies the MeterInit member of the COM event interface through Implements. The event
    ''' actually raised from the engine handler is the public MeterInit declared above.
    ''' </summary>
    Private Event MeterInit1 As obdeDor.__ChargenFunctions_MeterInitEventHandler Implements obdeDor.__ChargenFunctions_Event.MeterInit
    ''' <summary>
    ''' Unpacks SText and LCount from the engine's MeterInitEventArgs and re-raises them
    ''' positionally. The sender is dropped, because COM subscribers only see this wrapper.
    ''' </summary>
    Private Sub _realObject_MeterInit(ByVal sender As Object, ByVal e As belnetor.OfficeLine.Wawi.RENROZO.Chargen.MeterInitEventArgs) Handles _realObject.MeterInit
        RaiseEvent MeterInit(e.SText, e.LCount)
    End Sub

    ''' <summary>
    ''' Parameterless progress-step event; the engine's MeterUpdateEventArgs carries nothing that is
    ''' passed on.
    ''' </summary>
    Public Event MeterUpdate()
    Private Event MeterUpdate1 As obdeDor.__ChargenFunctions_MeterUpdateEventHandler Implements obdeDor.__ChargenFunctions_Event.MeterUpdate
    ''' <summary>
    ''' Forwards each engine MeterUpdate one-to-one, so a COM meter advances once per engine
    ''' notification.
    ''' </summary>
    Private Sub _realObject_MeterUpdate(ByVal sender As Object, ByVal e As belnetor.OfficeLine.Wawi.RENROZO.Chargen.MeterUpdateEventArgs) Handles _realObject.MeterUpdate
        RaiseEvent MeterUpdate()
    End Sub

    ''' <summary>
    ''' Signals COM subscribers that the progress meter should be taken down.
    ''' </summary>
    Public Event MeterRemove()
    Private Event MeterRemove1 As obdeDor.__ChargenFunctions_MeterRemoveEventHandler Implements obdeDor.__ChargenFunctions_Event.MeterRemove
    ''' <summary>
    ''' The engine's sender and event args are discarded, and only the notification itself crosses
    ''' to COM.
    ''' </summary>
    Private Sub _realObject_MeterRemove(ByVal sender As Object, ByVal e As belnetor.OfficeLine.Wawi.RENROZO.Chargen.MeterRemoveEventArgs) Handles _realObject.MeterRemove
        RaiseEvent MeterRemove()
    End Sub

    ''' <summary>
    ''' Status text event: only the text string is exposed to COM.
    ''' </summary>
    Public Event StatusInit(ByVal sText As String)
    Private Event StatusInit1 As obdeDor.__ChargenFunctions_StatusInitEventHandler Implements obdeDor.__ChargenFunctions_Event.StatusInit
    ''' <summary>
    ''' Takes SText from the engine's StatusInitEventArgs and raises it as the single COM argument.
    ''' </summary>
    Private Sub _realObject_StatusInit(ByVal sender As Object, ByVal e As belnetor.OfficeLine.Wawi.RENROZO.Chargen.StatusInitEventArgs) Handles _realObject.StatusInit
        RaiseEvent StatusInit(e.SText)
    End Sub

    ''' <summary>
    ''' Status-removal notification without arguments.
    ''' </summary>
    Public Event StatusRemove()
    Private Event StatusRemove1 As obdeDor.__ChargenFunctions_StatusRemoveEventHandler Implements obdeDor.__ChargenFunctions_Event.StatusRemove
    ''' <summary>
    ''' Re-raises the engine's StatusRemove, again without its sender or args.
    ''' </summary>
    Private Sub _realObject_StatusRemove(ByVal sender As Object, ByVal e As belnetor.OfficeLine.Wawi.RENROZO.Chargen.StatusRemoveEventArgs) Handles _realObject.StatusRemove
        RaiseEvent StatusRemove()
    End Sub

#End Region

#Region "Allgemeine Funktionen"

    ''' <summary>
    ''' Als Vorbereitung für das Anlegen einer neuen Charge werden die Defaultwerte der Analysenmerkmale übertragen
    ''' </summary>
    Public Sub gAnalysenMerkmaleCopyDefaults(ByVal oMan As OLSysIInterop90.Mandant, _
                                             ByVal sArtikel As String, _
                                             ByVal lAuspraegungID As Integer, _
                                             ByVal sCharge As String, _
                                             ByVal sKto As String, _
                                             ByVal lMode As obdeDor.ANALYSEN_COPY_MODES) Implements obdeDor.ChargenFunctions.gAnalysenMerkmaleCopyDefaults

        ' Each string parameter goes through HandleString before the engine sees it; the same step
        ' is repeated for the string arguments of most methods below.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sKto)
        ' The COM Mandant is cast to the interop Mandant class and unwrapped, so the engine
        ' receives its own Mandant type. A caller passing a Mandant object not created by that
        ' interop layer would fail this cast with an InvalidCastException. lMode is handed on
        ' unchanged as the COM enumeration value.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.AnalysenMerkmaleCopyDefaults(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, sKto, lMode)
    End Sub

    ''' <summary>
    ''' Als Vorbereitung für das Anlegen einer neuen Charge werden die Defaultwerte der Analysenmerkmale übertragen
    ''' </summary>
    Public Sub gAnalysenMerkmaleCopyDefaults2(ByVal oMan As OLSysIInterop90.Mandant, _
                                              ByVal sArtikel As String, _
                                              ByVal lAuspraegungID As Integer, _
                                              ByVal sCharge As String, _
                                              ByVal sKto As String, _
                                              ByVal lWiederholungsID As Integer, _
                                              ByVal oWiederholungsTyp As obdeDor.abaWiederholungsTyp, _
                                              ByVal sProbenPalette As String, _
                                              ByVal sProbenQuelle As String, _
                                              ByVal lMode As obdeDor.ANALYSEN_COPY_MODES) Implements obdeDor.ChargenFunctions.gAnalysenMerkmaleCopyDefaults2

        ' Same string preparation as gAnalysenMerkmaleCopyDefaults, extended to the two sample
        ' strings sProbenPalette and sProbenQuelle.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sKto)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sProbenPalette)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sProbenQuelle)
        ' Calls the longer engine overload of AnalysenMerkmaleCopyDefaults with the repetition ID,
        ' the unwrapped repetition type and the sample fields. The repetition type is cast to the
        ' interop abaWiederholungsTyp wrapper and unwrapped like the Mandant. A Nothing
        ' oWiederholungsTyp would make the GetRealObject call fail before the engine runs.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.AnalysenMerkmaleCopyDefaults(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, sKto, lWiederholungsID, CType(oWiederholungsTyp, abaWiederholungsTyp).GetRealObject, sProbenPalette, sProbenQuelle, lMode)
    End Sub

    ''' <summary>
    ''' Schreibt bei Chargen mit Intervallen die Vorgabewerte
    ''' </summary>
    Public Sub gAnalysenMerkmaleCopyIntervallDefaults(ByVal oMan As OLSysIInterop90.Mandant, _
                                                      ByVal sArtikel As String, _
                                                      ByVal lAuspraegungID As Integer, _
                                                      ByVal sCharge As String, _
                                                      ByVal sKto As String, _
                                                      ByVal lMode As obdeDor.ANALYSEN_COPY_MODES) Implements obdeDor.ChargenFunctions.gAnalysenMerkmaleCopyIntervallDefaults
        ' Only sArtikel, sCharge and sKto are strings here. lAuspraegungID and lMode pass through
        ' unchanged.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sKto)
        ' Delegates to the interval variant of the engine copy. The argument list is identical to
        ' gAnalysenMerkmaleCopyDefaults, so the two methods differ only in which engine routine
        ' runs.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.AnalysenMerkmaleCopyIntervallDefaults(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, sKto, lMode)
    End Sub


    ''' <summary>
    ''' Setzt eine Charge für einen Artikel
    ''' </summary>
    Public Function gbArtikelSetCharge(ByVal oMan As OLSysIInterop90.Mandant, _
                                       ByVal oChargenItem As abaIChargenErw90.ChargenItem, _
                                       Optional ByVal cSollmengeFA As Decimal = 0@, _
                                       Optional ByVal bForceNewCharge As Boolean = False, _
                                       Optional ByVal oErrors As OLSysIInterop90.ErrorCollection = Nothing) As Boolean _
                                 Implements obdeDor.ChargenFunctions.gbArtikelSetCharge

        ' Stays Nothing when the caller supplies no ErrorCollection, and the engine then receives
        ' Nothing rather than an empty collection. Several methods below instead start from New
        ' ApplicationStateInfo, so the two styles must not be swapped without checking the engine
        ' side.
        Dim oErrorCollection As ApplicationStateInfo = Nothing
        If oErrors IsNot Nothing Then
            ' Unwraps the caller's collection so that errors recorded by the engine land in the
            ' object the COM caller will inspect.
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' Pulls the engine-level ChargenItem out of the COM ChargenItem. This requires the
        ' caller's item to be the interop ChargenItem class, not some other implementation of the
        ' interface.
        Dim wrapped As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = CType(oChargenItem, belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem).GetRealObject
        ' Builds the local ChargenItem type around the engine item. The engine's ArtikelSetCharge
        ' works on this wrapper, not on the caller's object directly.
        Dim wrapper As New ChargenItem(wrapped)
        ' cSollmengeFA defaults to 0 and bForceNewCharge to False when the COM caller omits them.
        ' Both are passed through unchanged together with the possibly Nothing error collection.
        Dim blnResult As Boolean = belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ArtikelSetCharge(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, wrapper, cSollmengeFA, bForceNewCharge, oErrorCollection)

        ' If the engine changed the wrapper, as reported by Dirty, its state is copied back onto
        ' the caller's underlying item. This is how changes made inside ArtikelSetCharge become
        ' visible to the COM client holding oChargenItem. Without this step the caller would keep
        ' the pre-call values.
        If CType(wrapper, belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem).Dirty Then wrapper.CopyTo(wrapped, False, True)

        ' The Boolean comes straight from the engine; the copy-back above happens whether it is
        ' True or False.
        Return blnResult

    End Function

    ''' <summary>
    ''' liefert die aktuelle Charge als Objekt zurück
    ''' </summary>
    Public Function goCurrentCharge(ByVal oMan As OLSysIInterop90.Mandant, _
                                    ByVal sArtikel As String, _
                                    ByVal lAuspraegungID As Integer, _
                                    Optional ByVal sMaschinennummer As String = "", _
                                    Optional ByVal lFAID As Integer = 0, _
                                    Optional ByVal lSchichtID As Integer = 0) As abaIChargenErw90.ChargenItem Implements obdeDor.ChargenFunctions.goCurrentCharge

        ' sMaschinennummer defaults to an empty string. lFAID and lSchichtID default to 0 and are
        ' not converted.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sMaschinennummer)

        ' Looks up the current batch for article and variant, optionally narrowed by machine, FA
        ' ID and shift ID, which are passed through exactly as received.
        Dim oChargenItemImpl As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.CurrentChargenItem(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sMaschinennummer, lFAID, lSchichtID)

        ' A missing batch reaches COM as Nothing rather than as an empty item, so callers must
        ' test for Nothing.
        If oChargenItemImpl Is Nothing Then Return Nothing

        ' A found item is returned in a new interop ChargenItem wrapper around the engine object,
        ' so each call hands out a distinct COM object.
        Return New belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem(oChargenItemImpl)

    End Function

    Public Function gsCreateChargeExample(ByVal oMan As OLSysIInterop90.Mandant, _
                                          ByVal oChargenItem As abaIChargenErw90.ChargenItem, _
                                          ByVal oErrors As OLSysIInterop90.ErrorCollection) As String Implements obdeDor.ChargenFunctions.gsCreateChargeExample
        ' Unlike gbArtikelSetCharge, this method starts from a fresh ApplicationStateInfo, so the
        ' engine always receives a collection. Errors recorded in that fresh collection are not
        ' visible to a caller who passed Nothing.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' The caller's item must be the interop ChargenItem class for this cast to succeed.
        Dim wrapped As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = CType(oChargenItem, belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem).GetRealObject
        Dim wrapper As New ChargenItem(wrapped)

        ' Returns the engine's string directly. No Dirty check or copy-back follows, so the
        ' returned string is the only result the COM caller gets from this call.
        Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.CreateChargeExample(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, wrapper, oErrorCollection)

    End Function

    ''' <summary>
    ''' Legt eine Charge im System an
    ''' </summary>
    Public Function goCreateCharge(ByVal oMan As OLSysIInterop90.Mandant, _
                                   ByVal oChargenItem As abaIChargenErw90.ChargenItem, _
                                   ByVal sChargeDefault As String, _
                                   ByVal bNoRecalc As Boolean, _
                                   ByVal oErrors As OLSysIInterop90.ErrorCollection, _
                                   Optional ByVal bEtikettSpool As Boolean = True) As abaIChargenErw90.ChargenItem _
                             Implements obdeDor.ChargenFunctions.goCreateCharge

        ' Starts as Nothing when no ErrorCollection is supplied, the same convention as
        ' gbArtikelSetCharge.
        Dim oErrorCollection As ApplicationStateInfo = Nothing

        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If


        ' Reads the Mandant's user-defined property collection registered under the key "Charge"
        ' and unwraps it. CreateCharge receives this collection, whereas gbInsertCharge below
        ' passes a new empty one. The lookup happens through the COM Mandant before any engine
        ' call.
        Dim oUserPropertyCollection As UserDefinedFieldCollection = CType(oMan.colUserProperties("Charge"), Renlarex.OfficeLine.Interop90.UserPropertyCollection).GetRealObject

        ' sChargeDefault is the only string argument here and gets the same HandleString step as
        ' in the other methods.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sChargeDefault)

        ' Unwraps the caller's item and wraps it in the local ChargenItem type, as in
        ' gbArtikelSetCharge.
        Dim wrapped As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = CType(oChargenItem, belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem).GetRealObject
        Dim wrapper As New ChargenItem(wrapped)
        Dim resultWrapper As ChargenItem = Nothing
        Dim result As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = Nothing

        ' bNoRecalc is passed through as received. bEtikettSpool defaults to True when the COM
        ' caller omits it, so a label spool request is the default.
        resultWrapper = belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.CreateCharge(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, wrapper, sChargeDefault, bNoRecalc, oUserPropertyCollection, oErrorCollection, bEtikettSpool)

        ' When the engine creates nothing, COM receives Nothing.
        If resultWrapper Is Nothing Then Return Nothing

        ' The local wrapper type is assignable to the engine ChargenItem, so this widening
        ' assignment needs no conversion call.
        result = resultWrapper

        ' The created batch goes back to COM in a new interop wrapper. The caller's original
        ' oChargenItem is not updated here, because no Dirty copy-back is done in this method.
        Return New belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem(result)

    End Function


    ''' <summary>
    ''' Fügt eine neue Charge in die Datenbank ein
    ''' </summary>
    ''' <returns>True falls hat geklappt, ansonsten Fehlermeldung</returns>
    Public Function gbInsertCharge(ByVal oMan As OLSysIInterop90.Mandant, _
                                   ByVal oChargenItem As abaIChargenErw90.ChargenItem, _
                                   ByVal oErrors As OLSysIInterop90.ErrorCollection) As Boolean _
                             Implements obdeDor.ChargenFunctions.gbInsertCharge

        ' Nothing is kept when no collection is passed, so the engine receives Nothing in that
        ' case.
        Dim oErrorCollection As ApplicationStateInfo = Nothing
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        Dim wrapped As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = CType(oChargenItem, belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem).GetRealObject
        Dim wrapper As New ChargenItem(wrapped)
        ' InsertCharge receives a new, empty UserDefinedFieldCollection rather than the Mandant's
        ' "Charge" collection used by goCreateCharge.
        Dim blnResult As Boolean = belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.InsertCharge(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, wrapper, New UserDefinedFieldCollection, oErrorCollection)

        ' Same copy-back as in gbArtikelSetCharge: changes the engine made to the wrapper during
        ' the insert reach the caller's item only through this line.
        If CType(wrapper, belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem).Dirty Then wrapper.CopyTo(wrapped, False, True)

        Return blnResult

    End Function

    ''' <summary>
    ''' Fügt eine neue Charge in die Datenbank ein
    ''' </summary>
    ''' <returns>True falls hat geklappt, ansonsten Fehlermeldung</returns>
    Public Function gbInsertCharge2(ByVal oMan As OLSysIInterop90.Mandant, _
                                    ByVal lSecurityApp As draroRel.SECURITY_APPS, _
                                    ByVal oChargenItem As abaIChargenErw90.ChargenItem, _
                                    ByVal oErrors As OLSysIInterop90.ErrorCollection) _
                             As Boolean Implements obdeDor.ChargenFunctions.gbInsertCharge2
        ' Same error-collection convention as gbInsertCharge; the security application argument is
        ' the only difference in the signature.
        Dim oErrorCollection As ApplicationStateInfo = Nothing
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        Dim wrapped As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = CType(oChargenItem, belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem).GetRealObject
        Dim wrapper As New ChargenItem(wrapped)
        ' lSecurityApp is passed unchanged as the draroRel enumeration to InsertCharge2, followed
        ' by the same empty user-defined field collection.
        Dim blnResult As Boolean = belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.InsertCharge2(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, lSecurityApp, wrapper, New UserDefinedFieldCollection, oErrorCollection)

        ' Copies wrapper changes back to the caller's item when Dirty, so both insert variants
        ' update the caller's item the same way.
        If CType(wrapper, belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem).Dirty Then wrapper.CopyTo(wrapped, False, True)

        Return blnResult

    End Function

    ''' <summary>
    ''' Asks the engine to generate a batch from the caller's item and returns the generated batch
    ''' as a new COM item.
    ''' </summary>
    Public Function goGenerateCharge(ByVal oMan As OLSysIInterop90.Mandant, _
                                     ByVal oChargenItem As abaIChargenErw90.ChargenItem, _
                                     ByVal oErrors As OLSysIInterop90.ErrorCollection) As abaIChargenErw90.ChargenItem Implements obdeDor.ChargenFunctions.goGenerateCharge

        ' Nothing stays Nothing here, in line with the other ChargenItem-based methods except
        ' gsCreateChargeExample.
        Dim oErrorCollection As ApplicationStateInfo = Nothing
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        Dim wrapped As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = CType(oChargenItem, belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem).GetRealObject
        Dim wrapper As New ChargenItem(wrapped)
        Dim resultWrapper As ChargenItem = Nothing
        Dim result As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = Nothing

        ' The batch string is read through the COM interface property oChargenItem.sCharge rather
        ' than from the unwrapped engine item. Unlike most string arguments in this class, it does
        ' not go through HandleString.
        resultWrapper = belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.GenerateCharge(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, wrapper, oChargenItem.sCharge, oErrorCollection)

        ' No generated batch means Nothing goes back to COM.
        If resultWrapper Is Nothing Then Return Nothing

        result = resultWrapper

        ' The result is wrapped in a new interop ChargenItem. The input item is not updated,
        ' because no Dirty copy-back is done here.
        Return New belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem(result)

    End Function

    ''' <summary>
    ''' Same as goGenerateCharge, with a draroRel.SECURITY_APPS value forwarded to the engine.
    ''' </summary>
    Public Function goGenerateCharge2(ByVal oMan As OLSysIInterop90.Mandant, _
                                     ByVal lSecurityApp As draroRel.SECURITY_APPS, _
                                     ByVal oChargenItem As abaIChargenErw90.ChargenItem, _
                                     ByVal oErrors As OLSysIInterop90.ErrorCollection) As abaIChargenErw90.ChargenItem Implements obdeDor.ChargenFunctions.goGenerateCharge2

        Dim oErrorCollection As ApplicationStateInfo = Nothing
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        Dim wrapped As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = CType(oChargenItem, belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem).GetRealObject
        Dim wrapper As New ChargenItem(wrapped)
        Dim resultWrapper As ChargenItem = Nothing
        Dim result As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = Nothing

        ' Calls GenerateCharge2 with lSecurityApp placed before the wrapper, and sCharge read from
        ' the COM interface as in goGenerateCharge. The Nothing check and re-wrapping that follow
        ' mirror goGenerateCharge.
        resultWrapper = belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.GenerateCharge2(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, lSecurityApp, wrapper, oChargenItem.sCharge, oErrorCollection)

        If resultWrapper Is Nothing Then Return Nothing

        result = resultWrapper

        Return New belnetor.OfficeLine.Erweiterungen.Chargen.Interop.ChargenItem(result)

    End Function


    ''' <summary>
    ''' Berechnung des MHD's bzw. des Verfallsdatums.
    ''' </summary>
    Public Function gdtChargeCalcMHD(ByVal man As OLSysIInterop90.Mandant,
                                     ByVal artikel As String,
                                     ByVal produktionsdatum As Date,
                                     Optional ByVal verfallsdatum As Date = #1/1/1900#,
                                     Optional ByVal faid As Integer = 0,
                                     Optional ByVal errors As OLSysIInterop90.ErrorCollection = Nothing) As Date _
                             Implements obdeDor.ChargenFunctions.gdtChargeCalcMHD

        ' Only the article string is prepared; the dates and faid pass through as received.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(artikel)
        ' Falls back to a fresh ApplicationStateInfo when no error collection is given, so
        ' ChargeCalcMHD always receives one.
        Dim oError As ApplicationStateInfo = DirectCast(If(errors IsNot Nothing, CType(errors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject, New Renlarex.OfficeLine.Shared.ApplicationStateInfo), Renlarex.OfficeLine.Shared.ApplicationStateInfo)
        ' The COM default of 1/1/1900 marks an omitted expiry date and is translated into
        ' Date.MinValue for the engine. For example, a caller that supplies only article and
        ' production date arrives here with 1/1/1900, and the engine is called with Date.MinValue.
        ' An explicit 1/1/1900 from the caller is treated the same way.
        If verfallsdatum = #1/1/1900# Then verfallsdatum = Date.MinValue
        ' Wawi resolves through the enclosing belnetor.OfficeLine namespace to the same engine
        ' class the other methods call.
        Return Wawi.RENROZO.Chargen.ChargenFunctions.ChargeCalcMHD(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, artikel, produktionsdatum, verfallsdatum, faid, oError)

    End Function

    ''' <summary>
    ''' Alle Paletten und Positionen der Charge freigeben
    ''' </summary>
    Public Sub gChargeFreigeben(ByVal oMan As OLSysIInterop90.Mandant, _
                                ByVal sArtikel As String, _
                                ByVal lAuspraegungID As Integer, _
                                ByVal sCharge As String, _
                                ByVal bMitPaletten As Boolean, _
                                ByRef lCountUpdated As Integer, _
                                ByVal oErrors As OLSysIInterop90.ErrorCollection) Implements obdeDor.ChargenFunctions.gChargeFreigeben

        ' A fresh ApplicationStateInfo is used when no collection is passed, so the engine always
        ' gets a non-null collection. Its contents are discarded in that case.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' Only the article and batch strings are prepared; lAuspraegungID and bMitPaletten pass
        ' through.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        ' The two literal True values and the trailing False are fixed by this wrapper and cannot
        ' be set from COM. gChargeFreigebenRekursiv makes the same call with that last flag set to
        ' True. lCountUpdated is ByRef here, and it is never assigned in this method, so only the
        ' engine can give it a value.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ChargeFreigeben(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, True, True, bMitPaletten, False, lCountUpdated, oErrorCollection)
    End Sub

    ''' <summary>
    ''' Alle Paletten und Positionen der Charge rekursiv freigeben, d.h. auf freigegeben setzen
    ''' </summary>
    Public Sub gChargeFreigebenRekursiv(ByVal oMan As OLSysIInterop90.Mandant, _
                                        ByVal sArtikel As String, _
                                        ByVal lAuspraegungID As Integer, _
                                        ByVal sCharge As String, _
                                        ByVal bMitPaletten As Boolean, _
                                        ByRef lCountUpdated As Integer, _
                                        ByVal oErrors As OLSysIInterop90.ErrorCollection) Implements obdeDor.ChargenFunctions.gChargeFreigebenRekursiv

        ' Same error-collection fallback as gChargeFreigeben.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        ' Identical to gChargeFreigeben except for the flag after bMitPaletten, which is True
        ' here. Keep the two calls aligned when the engine signature changes.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ChargeFreigeben(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, True, True, bMitPaletten, True, lCountUpdated, oErrorCollection)
    End Sub


    ''' <summary>
    ''' Sperrstatus und Sperrgrund der Charge ändern (inkl. Paletten und Positionen)
    ''' </summary>
    Public Sub gChargeSperrgrundAendern(ByVal oMan As OLSysIInterop90.Mandant, _
                                        ByVal sArtikel As String, _
                                        ByVal lAuspraegungID As Integer, _
                                        ByVal sCharge As String, _
                                        ByVal bFreigabe As Boolean, _
                                        ByVal lSperrgrund As Integer, _
                                        ByVal sMassnahme As String, _
                                        ByVal sKommentar As String, _
                                        ByVal sBezeichnung As String, _
                                        ByVal bMitPaletten As Boolean, _
                                        ByRef lCountUpdated As Integer, _
                                        ByVal oErrors As OLSysIInterop90.ErrorCollection) Implements obdeDor.ChargenFunctions.gChargeSperrgrundAendern
        ' A fresh ApplicationStateInfo is used when the caller passes none.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sBezeichnung)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sMassnahme)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sKommentar)
        ' The COM signature orders the texts sMassnahme, sKommentar, sBezeichnung, while the
        ' engine expects sBezeichnung, sMassnahme, sKommentar. The reordering here must be kept
        ' when either signature changes. The literals False, True, True and the False after
        ' bMitPaletten are fixed by this wrapper. The recursive variant changes only that last
        ' False to True.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ChargeSperrgrundAendern(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, bFreigabe, lSperrgrund, sBezeichnung, sMassnahme, sKommentar, False, True, True, bMitPaletten, False, lCountUpdated, oErrorCollection)
    End Sub

    ''' <summary>
    ''' Sperrstatus und Sperrgrund der Charge ändern (inkl. Paletten und Positionen)
    ''' </summary>
    Public Sub gChargeSperrgrundAendernRekursiv(ByVal oMan As OLSysIInterop90.Mandant, _
                                                ByVal sArtikel As String, _
                                                ByVal lAuspraegungID As Integer, _
                                                ByVal sCharge As String, _
                                                ByVal bFreigabe As Boolean, _
                                                ByVal lSperrgrund As Integer, _
                                                ByVal sMassnahme As String, _
                                                ByVal sKommentar As String, _
                                                ByVal sBezeichnung As String, _
                                                ByVal bMitPaletten As Boolean, _
                                                ByRef lCountUpdated As Integer, _
                                                ByVal oErrors As OLSysIInterop90.ErrorCollection) Implements obdeDor.ChargenFunctions.gChargeSperrgrundAendernRekursiv
        ' Same error-collection fallback as the non-recursive variant.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sBezeichnung)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sMassnahme)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sKommentar)
        ' Same text reordering as gChargeSperrgrundAendern, with the flag after bMitPaletten set
        ' to True. That flag is the only argument that differs between the two methods.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ChargeSperrgrundAendern(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, bFreigabe, lSperrgrund, sBezeichnung, sMassnahme, sKommentar, False, True, True, bMitPaletten, True, lCountUpdated, oErrorCollection)

    End Sub


    ''' <summary>
    ''' Setzt die Charge inaktiv (inkl. Paletten und Positionen)
    ''' </summary>
    Public Function gbChargeInaktivSetzen(ByVal oMan As OLSysIInterop90.Mandant, _
                                          ByVal sArtikel As String, _
                                          ByVal lAuspraegungID As Integer, _
                                          ByVal sCharge As String, _
                                          ByVal oErrors As OLSysIInterop90.ErrorCollection, _
                                          ByVal bMitPaletten As Boolean, _
                                          ByRef lCountUpdated As Integer) As Boolean Implements obdeDor.ChargenFunctions.gbChargeInaktivSetzen

        ' Strings are prepared before the error collection is built. The order has no effect here,
        ' because neither step depends on the other.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)

        ' The engine always receives a collection, freshly created when oErrors is Nothing.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' Note that oErrors comes before bMitPaletten and lCountUpdated in both signatures, unlike
        ' most methods here, where the error collection is last. The engine's Boolean result is
        ' returned unchanged.
        Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ChargeInaktivSetzen(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, oErrorCollection, bMitPaletten, lCountUpdated)

    End Function


    ''' <summary>
    ''' Neue Charge anlegen
    ''' </summary>
    Public Sub gChargenwechsel(ByVal man As OLSysIInterop90.Mandant, _
                               ByVal artikel As String, _
                               ByVal lAuspraegungID As Integer, _
                               ByVal maschinennummer As String, _
                               ByVal faid As Integer, _
                               ByVal langtext As String, _
                               ByVal errors As OLSysIInterop90.ErrorCollection) Implements obdeDor.ChargenFunctions.gChargenwechsel

        ' langtext is prepared along with the article and machine number; lAuspraegungID and faid
        ' pass through as received.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(artikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(maschinennummer)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(langtext)
        ' The inline If substitutes a new ApplicationStateInfo for a missing ErrorCollection, the
        ' same fallback as gdtChargeCalcMHD. The batch change runs entirely in the engine, and
        ' this Sub returns nothing to COM.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.Chargenwechsel(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, artikel, lAuspraegungID, maschinennummer, faid, langtext, DirectCast(If(errors IsNot Nothing, CType(errors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject, New Renlarex.OfficeLine.Shared.ApplicationStateInfo), Renlarex.OfficeLine.Shared.ApplicationStateInfo))

    End Sub

    ''' <summary>
    ''' Setzt den Sperrstatus für eine Palette bzw aller Chargenpositionen die auf dieser Palette liegen.
    ''' </summary>
    Public Sub gPaletteSperrgrundAendern(ByVal oMan As OLSysIInterop90.Mandant, _
                                         ByVal bFreigabe As Boolean, _
                                         ByVal lSperrgrund As Integer, _
                                         ByVal sBezeichnung As String, _
                                         ByVal sMassnahme As String, _
                                         ByVal sKommentar As String, _
                                         ByVal oErrors As OLSysIInterop90.ErrorCollection, _
                                         Optional ByVal sNVE As String = "", _
                                         Optional ByVal nBelegjahr As Short = 0, _
                                         Optional ByVal sGUID As String = "", _
                                         Optional ByVal bUseOwnTrans As Boolean = True, _
                                         Optional ByRef lCountUpdated As Integer = 0) Implements obdeDor.ChargenFunctions.gPaletteSperrgrundAendern
        ' A fresh ApplicationStateInfo is used when the caller passes none.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' The three texts and the two optional identifier strings are prepared. nBelegjahr is a
        ' Short and is passed unchanged, with 0 as its default.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sBezeichnung)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sMassnahme)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sKommentar)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sNVE)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sGUID)
        ' The texts already arrive in the engine's order (sBezeichnung, sMassnahme, sKommentar),
        ' unlike gChargeSperrgrundAendern. The literals False, False, True are fixed by this
        ' wrapper. The pallet identifiers sNVE, nBelegjahr and sGUID default to "", 0 and "". They
        ' are passed together so that the engine decides which of them identifies the pallet.
        ' bUseOwnTrans defaults to True.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.PaletteSperrgrundAendern(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, bFreigabe, lSperrgrund, sBezeichnung, sMassnahme, sKommentar, False, False, True, oErrorCollection, sNVE, nBelegjahr, sGUID, bUseOwnTrans, lCountUpdated)
    End Sub

    ''' <summary>
    ''' Hebt für eine Palette die Sperre auf.
    ''' der Status wechselt von NichtFreigegeben auf Freigegeben, nur zulässig, wenn sperrgrundID = 0
    ''' </summary>
    Public Sub gPaletteFreigeben(ByVal oMan As OLSysIInterop90.Mandant, _
                                 ByVal oErrors As OLSysIInterop90.ErrorCollection, _
                                 Optional ByVal sNVE As String = "", _
                                 Optional ByVal nBelegjahr As Short = 0, _
                                 Optional ByVal sGUID As String = "", _
                                 Optional ByVal bUseOwnTrans As Boolean = True, _
                                 Optional ByRef lCountUpdated As Integer = 0) Implements obdeDor.ChargenFunctions.gPaletteFreigeben

        ' A fresh ApplicationStateInfo is used when no collection is given.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' Only the identifier strings need preparation here, because this method carries no texts.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sNVE)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sGUID)
        ' The literals False and True are fixed by this wrapper. Identification, the transaction
        ' flag and the ByRef count are passed through as received, in the same order as for
        ' gPaletteSperrgrundAendern.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.PaletteFreigeben(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, False, True, oErrorCollection, sNVE, nBelegjahr, sGUID, bUseOwnTrans, lCountUpdated)
    End Sub

    ''' <summary>
    ''' Palette inaktiv setzen
    ''' </summary>
    Public Function gbPaletteInaktivSetzen(ByVal man As OLSysIInterop90.Mandant, _
                                            Optional ByVal nve As String = "", _
                                            Optional ByVal belegjahr As Short = 0, _
                                            Optional ByVal guid As String = "", _
                                            Optional ByVal useOwnTrans As Boolean = True, _
                                            Optional ByRef countUpdated As Integer = 0, _
                                            Optional ByVal errors As OLSysIInterop90.ErrorCollection = Nothing) As Boolean Implements obdeDor.ChargenFunctions.gbPaletteInaktivSetzen

        ' Here the error collection is the last optional parameter, so COM callers can omit
        ' everything but the Mandant.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(nve)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(guid)
        ' With errors omitted, a fresh collection is created and the engine still receives a
        ' non-null one.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If errors IsNot Nothing Then
            oErrorCollection = CType(errors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' The engine's Boolean result is returned unchanged; countUpdated is ByRef and receives
        ' only what the engine sets.
        Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.PaletteInaktivSetzen(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, nve, belegjahr, guid, useOwnTrans, countUpdated, oErrorCollection)

    End Function

    ''' <summary>
    ''' Setzt den Sonderfreigabestatus einer Charge und ihrer untergeordneten Paletten und Positionen
    ''' </summary>
    Public Sub gChargeSonderfreigabeAendern(ByVal oMan As OLSysIInterop90.Mandant, _
                                            ByVal sArtikel As String, _
                                            ByVal lAuspraegungID As Integer, _
                                            ByVal sCharge As String, _
                                            ByVal bAktiv As Boolean, _
                                            ByVal lSonderfreigabe As Integer, _
                                            ByVal sBezeichnung As String, _
                                            ByVal bMitPaletten As Boolean, _
                                            ByRef lCountUpdated As Integer, _
                                            ByVal oErrors As OLSysIInterop90.ErrorCollection) Implements obdeDor.ChargenFunctions.gChargeSonderfreigabeAendern

        ' A fresh ApplicationStateInfo is used when oErrors is Nothing.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' sCharge, sArtikel and sBezeichnung are prepared. The integer special-release code and
        ' the flags pass through unchanged.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sBezeichnung)
        ' The literals True, True and the False after bMitPaletten are fixed by this wrapper. The
        ' recursive variant below differs only in that last flag. bAktiv and lSonderfreigabe come
        ' straight from the caller.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ChargeSonderfreigabeAendern(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, bAktiv, lSonderfreigabe, sBezeichnung, True, True, bMitPaletten, False, lCountUpdated, oErrorCollection)
    End Sub

    ''' <summary>
    ''' Setzt den Sonderfreigabestatus einer Charge und ihrer untergeordneten Paletten (rekursiv d.h. alle Ebenen) und Positionen
    ''' </summary>
    Public Sub gChargeSonderfreigabeAendernRekursiv(ByVal oMan As OLSysIInterop90.Mandant, _
                                            ByVal sArtikel As String, _
                                            ByVal lAuspraegungID As Integer, _
                                            ByVal sCharge As String, _
                                            ByVal bAktiv As Boolean, _
                                            ByVal lSonderfreigabe As Integer, _
                                            ByVal sBezeichnung As String, _
                                            ByVal bMitPaletten As Boolean, _
                                            ByRef lCountUpdated As Integer, _
                                            ByVal oErrors As OLSysIInterop90.ErrorCollection) Implements obdeDor.ChargenFunctions.gChargeSonderfreigabeAendernRekursiv

        ' Same error-collection fallback as the non-recursive variant.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sBezeichnung)
        ' Identical to gChargeSonderfreigabeAendern except for the True after bMitPaletten.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ChargeSonderfreigabeAendern(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, bAktiv, lSonderfreigabe, sBezeichnung, True, True, bMitPaletten, True, lCountUpdated, oErrorCollection)
    End Sub


    ''' <summary>
    ''' Setzt den Sonderfreigabestatus für eine Palette bzw aller Chargenpositionen die auf dieser Palette liegen.
    ''' </summary>
    Public Sub gPaletteSonderfreigabeAendern(ByVal oMan As OLSysIInterop90.Mandant, _
                                             ByVal bAktiv As Boolean, _
                                             ByVal lSonderfreigabe As Integer, _
                                             ByVal sBezeichnung As String, _
                                             ByVal oErrors As OLSysIInterop90.ErrorCollection, _
                                             Optional ByVal sNVE As String = "", _
                                             Optional ByVal nBelegjahr As Short = 0, _
                                             Optional ByVal sGUID As String = "", _
                                             Optional ByVal bUseOwnTrans As Boolean = True, _
                                             Optional ByRef lCountUpdated As Integer = 0) Implements obdeDor.ChargenFunctions.gPaletteSonderfreigabeAendern

        ' A fresh ApplicationStateInfo is used when the caller passes none.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' The identifier strings and the description are prepared; bAktiv and lSonderfreigabe are
        ' not converted.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sNVE)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sGUID)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sBezeichnung)

        ' The literals False and True are fixed by this wrapper. The pallet identifiers,
        ' bUseOwnTrans and lCountUpdated follow in the same order as in gPaletteFreigeben.
        belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.PaletteSonderfreigabeAendern(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, bAktiv, lSonderfreigabe, sBezeichnung, False, True, oErrorCollection, sNVE, nBelegjahr, sGUID, bUseOwnTrans, lCountUpdated)
    End Sub

    ''' <summary>
    ''' Zählt Paletten bei Ausleitungspositionen bzw Artikelverfügbarkeiten
    ''' </summary>
    Public Function glChargeCountPaletten(ByVal oMan As OLSysIInterop90.Mandant, _
                                          ByVal sArtikel As String, _
                                          ByVal lAuspraegungID As Integer, _
                                          ByVal sCharge As String, _
                                          ByVal bFreigabeStatusPruefen As Boolean, _
                                          ByVal lFreigabeStatus As draroRel.abaFREIGABE_STATUS) As Integer Implements obdeDor.ChargenFunctions.glChargeCountPaletten

        ' No error collection is involved in this method; only the two strings are prepared.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        ' When bFreigabeStatusPruefen is set, lFreigabeStatus is used as the filter by the engine.
        ' Both are passed as received, and the engine's count is returned directly.
        Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ChargeCountPaletten(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, bFreigabeStatusPruefen, lFreigabeStatus)
    End Function

    ''' <summary>
    ''' Anzahl WE-Paletten einer Charge ermitteln
    ''' </summary>
    Public Function glChargeCountWEPaletten(ByVal oMan As OLSysIInterop90.Mandant, _
                                            ByVal sArtikel As String, _
                                            ByVal lAuspraegungID As Integer, _
                                            ByVal sCharge As String, _
                                            ByVal bFreigabeStatusPruefen As Boolean, _
                                            ByVal lFreigabeStatus As draroRel.abaFREIGABE_STATUS, _
                                            ByVal bRekursiv As Object) As Integer Implements obdeDor.ChargenFunctions.glChargeCountWEPaletten

        Throw New NotImplementedException("Die Funktion 'glChargeCountWEPaletten' ist noch nicht implementiert!")

    End Function

    ''' <summary>
    ''' Verwendung einer Charge/Cuvee für einen Arbeitsplatz hinzufügen 
    ''' </summary>
    Public Function gbChargeAddArbeitsplatz(ByVal oMan As OLSysIInterop90.Mandant, _
                                            ByVal sArtikel As String, _
                                            ByVal lAuspraegungID As Integer, _
                                            ByVal sCharge As String, _
                                            ByVal sMaschinennummer As String) As Boolean Implements obdeDor.ChargenFunctions.gbChargeAddArbeitsplatz
        ' Article, batch and machine number are the only inputs, and all three are strings.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sMaschinennummer)
        ' Returns the engine's Boolean unchanged, without any error collection.
        Return belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ChargeAddArbeitsplatz(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, sMaschinennummer)
    End Function


    ''' <summary>
    ''' Etiketten für eine Probe drucken
    ''' </summary>
    Public Function gProbenEtikett(ByVal oMan As OLSysIInterop90.Mandant, _
                                   ByVal sArtikel As String, _
                                   ByVal lAuspraegungID As Integer, _
                                   ByVal sCharge As String, _
                                   ByVal sDrucker As String, _
                                   ByVal sBericht As String, _
                                   ByVal nAnzahlEtiketten As Short, _
                                   ByVal bPreview As Boolean, _
                                   ByVal bPreviewManuellGesetzt As Boolean, _
                                   ByVal oErrors As OLSysIInterop90.ErrorCollection) As obdeDor.abaChargeDruck Implements obdeDor.ChargenFunctions.gProbenEtikett

        ' Printer and report names are prepared along with article and batch.
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sArtikel)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sCharge)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sDrucker)
        Renlarex.Core.Tools.COMInteropHelper.HandleString(sBericht)

        ' A fresh ApplicationStateInfo is used when oErrors is Nothing.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If

        ' The engine's print result is wrapped in a new abaChargeDruck so that COM receives its
        ' own interface type. The copy count, preview flag and manual-preview flag pass through
        ' unchanged.
        Return New abaChargeDruck(belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ProbenEtikett(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, sArtikel, lAuspraegungID, sCharge, sDrucker, sBericht, nAnzahlEtiketten, bPreview, bPreviewManuellGesetzt, oErrorCollection))
    End Function

    ''' <summary>
    ''' Erstellt und druckt die Probeetiketten für alle zu druckenden Chargen
    ''' </summary>
    Public Function gProbenEtiketten(oMan As OLSysIInterop90.Mandant, oErrors As OLSysIInterop90.ErrorCollection) As obdeDor.abaChargeDruckCol Implements obdeDor.ChargenFunctions.gProbenEtiketten
        ' This method takes no strings, so the error-collection fallback is the only preparation.
        Dim oErrorCollection As ApplicationStateInfo = New ApplicationStateInfo
        If oErrors IsNot Nothing Then
            oErrorCollection = CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject
        End If
        ' Prints sample labels for every batch the engine selects and wraps the engine's
        ' collection in a new abaChargeDruckCollection for COM.
        Return New abaChargeDruckCollection(belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.ProbenEtiketten(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, oErrorCollection))
    End Function


#End Region

End Class
End Namespace
