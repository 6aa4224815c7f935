' Wraps classes from the Basic layer as COM objects, so COM clients can reach constants, nullable
' values, shared helper functions and license editing through the draroRel interfaces. Each class
' keeps its wrapped object in _realObject. That object is built by a parameterless constructor
' when COM creates the class, or handed in by .NET code, and every class except abaLicProvider
' returns it through GetRealObject. The three nullable classes model an optional value as a
' bHasValue flag, a value property and Clear. BasicFunctions and abaLicProvider unwrap their COM
' Mandant arguments with CType and GetRealObject, then forward to shared methods, passing most
' string arguments through COMInteropHelper.HandleString first.
Imports belnetor.OfficeLine.Wawi.RENROZO

Namespace belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop

    ''' <summary>
    ''' ClassInterface None together with ComDefaultInterface means COM sees only the
    ''' draroRel._abaEnum interface. The ProgId and Guid are what clients bind to, so both must stay
    ''' fixed for existing registrations to keep working, as for every class in this file.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("draroRel.abaEnum"), _
    System.Runtime.InteropServices.ComDefaultInterface(GetType(draroRel._abaEnum)), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
    System.Runtime.InteropServices.Guid("e4f611f0-b310-49d9-a309-463db8d7c88d")> _
    Public Class abaEnum
        Implements draroRel.abaEnum
        ''' <summary>
        ''' Held only so GetRealObject can return it; the properties read shared constants and never
        ''' touch this instance.
        ''' </summary>
        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum
        Public Sub New()
            ' Used when COM creates the object, because COM creation needs a public parameterless
            ' constructor.
            _realObject = New belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum()
        End Sub
        Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum
            Return _realObject
        End Function


        ''' <summary>
        ''' Each property here returns the shared member of the same name on the Basic abaEnum, so
        ''' every instance reports the same values and COM clients cannot change them.
        ''' </summary>
        Public ReadOnly Property VAR_PROD_KEINE_PPS() As String Implements draroRel.abaEnum.VAR_PROD_KEINE_PPS
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.VAR_PROD_KEINE_PPS
            End Get
        End Property

        Public ReadOnly Property VAR_PROD_BAUKNECHT() As String Implements draroRel.abaEnum.VAR_PROD_BAUKNECHT
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.VAR_PROD_BAUKNECHT
            End Get
        End Property

        Public ReadOnly Property VAR_PROD_INTERNE_FA() As String Implements draroRel.abaEnum.VAR_PROD_INTERNE_FA
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.VAR_PROD_INTERNE_FA
            End Get
        End Property

        Public ReadOnly Property TABLE_FA_BELEGE_PPS() As String Implements draroRel.abaEnum.TABLE_FA_BELEGE_PPS
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.TABLE_FA_BELEGE_PPS
            End Get
        End Property

        Public ReadOnly Property TABLE_FA_BELEGE_PPS_KEINE() As String Implements draroRel.abaEnum.TABLE_FA_BELEGE_PPS_KEINE
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.TABLE_FA_BELEGE_PPS_KEINE
            End Get
        End Property

        Public ReadOnly Property ETIKETTENTYP_SPOOLER_PALETTENETIKETT() As String Implements draroRel.abaEnum.ETIKETTENTYP_SPOOLER_PALETTENETIKETT
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.ETIKETTENTYP_SPOOLER_PALETTENETIKETT
            End Get
        End Property

        Public ReadOnly Property ETIKETTENTYP_SPOOLER_PALETTENETIKETT_BEZEICHNUNG() As String Implements draroRel.abaEnum.ETIKETTENTYP_SPOOLER_PALETTENETIKETT_BEZEICHNUNG
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.ETIKETTENTYP_SPOOLER_PALETTENETIKETT_BEZEICHNUNG
            End Get
        End Property

        Public ReadOnly Property ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR() As String Implements draroRel.abaEnum.ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR
            End Get
        End Property

        Public ReadOnly Property ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR_BEZEICHNUNG() As String Implements draroRel.abaEnum.ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR_BEZEICHNUNG
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR_BEZEICHNUNG
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Lets COM clients hold a Decimal that may be absent: bHasValue reports presence, cCurValue
    ''' reads or sets it, and Clear removes it.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("draroRel.abaNullableCur"), _
    System.Runtime.InteropServices.ComDefaultInterface(GetType(draroRel._abaNullableCur)), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
    System.Runtime.InteropServices.Guid("33d1ccb1-e229-4a32-9608-73a467ad3f78")> _
    Public Class abaNullableCur
        Implements draroRel.abaNullableCur

        ''' <summary>
        ''' Nothing stands for no value; this is the only state the class keeps.
        ''' </summary>
        Private _realObject As Decimal?
        Public Sub New()
            ' A Decimal? field already starts as Nothing, so this call only makes the empty
            ' starting state explicit.
            Clear()
        End Sub
        Public Sub New(ByVal realObject As Decimal?)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As Decimal?
            Return _realObject
        End Function

        ''' <summary>
        ''' Every branch assigns Nothing, so after Clear bHasValue is False whatever the previous
        ''' state was.
        ''' </summary>
        Public Sub Clear() Implements draroRel.abaNullableCur.Clear
            If _realObject.HasValue = False Then
                _realObject = Nothing
            ElseIf _realObject.HasValue Then
                _realObject = Nothing
            Else
            End If
        End Sub

        Public ReadOnly Property bHasValue() As Boolean Implements draroRel.abaNullableCur.bHasValue
            Get
                Return _realObject.HasValue
            End Get
        End Property

        ''' <summary>
        ''' The getter reads Nullable.Value, which throws InvalidOperationException while no value
        ''' is held, so callers check bHasValue first. The setter always leaves a value: after
        ''' setting 12.5, bHasValue is True and the getter returns 12.5; after Clear, bHasValue is
        ''' False and the getter throws.
        ''' </summary>
        Public Property cCurValue() As Decimal Implements draroRel.abaNullableCur.cCurValue
            Get
                Return _realObject.Value
            End Get
            Set(ByVal value As Decimal)
                _realObject = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Follows the same pattern as abaNullableCur, holding a DateTime? instead of a Decimal?.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("draroRel.abaNullableDate"), _
    System.Runtime.InteropServices.ComDefaultInterface(GetType(draroRel._abaNullableDate)), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
    System.Runtime.InteropServices.Guid("cb418a97-288b-47e4-b3be-866ce887109c")> _
    Public Class abaNullableDate
        Implements draroRel.abaNullableDate

        Private _realObject As DateTime?
        Public Sub New()
            ' Starts empty, the same way abaNullableCur does.
            Clear()
        End Sub
        Public Sub New(ByVal realObject As DateTime?)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As DateTime?
            Return _realObject
        End Function

        Public Sub Clear() Implements draroRel.abaNullableDate.Clear
            If _realObject.HasValue = False Then
                _realObject = Nothing
            ElseIf _realObject.HasValue Then
                _realObject = Nothing
            Else
            End If
        End Sub

        Public ReadOnly Property bHasValue() As Boolean Implements draroRel.abaNullableDate.bHasValue
            Get
                Return _realObject.HasValue
            End Get
        End Property

        ''' <summary>
        ''' As with cCurValue, reading while bHasValue is False throws InvalidOperationException,
        ''' and setting any DateTime makes bHasValue True until Clear is called.
        ''' </summary>
        Public Property dtDateValue() As DateTime Implements draroRel.abaNullableDate.dtDateValue
            Get
                Return _realObject.Value
            End Get
            Set(ByVal value As DateTime)
                _realObject = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds an arbitrary Object, so absence is a Nothing reference rather than an empty Nullable.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("draroRel.abaNullableVar"), _
    System.Runtime.InteropServices.ComDefaultInterface(GetType(draroRel._abaNullableVar)), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
    System.Runtime.InteropServices.Guid("3a9f148f-ba32-457d-b6d5-aae266af2ab3")> _
    Public Class abaNullableVar
        Implements draroRel.abaNullableVar

        Private _realObject As Object
        Public Sub New()
            Clear()
        End Sub
        Public Sub New(ByVal realObject As Object)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As Object
            Return _realObject
        End Function

        Public Sub Clear() Implements draroRel.abaNullableVar.Clear
            _realObject = Nothing
        End Sub

        ''' <summary>
        ''' Any non-Nothing reference counts as a value, so a boxed 0 or False still gives True.
        ''' </summary>
        Public ReadOnly Property bHasValue() As Boolean Implements draroRel.abaNullableVar.bHasValue
            Get
                Return Not (_realObject Is Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the typed wrappers, the getter never throws: with no value it returns Nothing.
        ''' Setting Nothing has the same effect as Clear.
        ''' </summary>
        Public Property vntValue() As Object Implements draroRel.abaNullableVar.vntValue
            Get
                Return _realObject
            End Get
            Set(ByVal value As Object)
                _realObject = value
            End Set
        End Property

        ''' <summary>
        ''' Writes the same field as the vntValue setter, so a COM client may use either route and
        ''' both leave identical state.
        ''' </summary>
        Public Sub let_vntValue(ByVal Param As Object) Implements draroRel.abaNullableVar.let_vntValue
            _realObject = Param
        End Sub
    End Class

    ''' <summary>
    ''' Most members call shared methods, so the wrapped instance matters only for
    ''' gSetDatumPalettenVerarbeitet. Every Mandant argument must be the
    ''' Renlarex.OfficeLine.Interop90.Mandant class. Any other implementation of the interface throws
    ''' InvalidCastException in CType, and Nothing fails when GetRealObject is called.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("draroRel.BasicFunctions"), _
    System.Runtime.InteropServices.ComDefaultInterface(GetType(draroRel._BasicFunctions)), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
    System.Runtime.InteropServices.Guid("75099518-9114-437a-92a8-aa383b56a89e")> _
    Public Class BasicFunctions
        Implements draroRel.BasicFunctions

        ''' <summary>
        ''' If a .NET caller passes Nothing to New(realObject), the shared-method members keep
        ''' working, while gSetDatumPalettenVerarbeitet throws NullReferenceException.
        ''' </summary>
        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions
        Public Sub New()
            _realObject = New belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions()
        End Sub
        ''' <summary>
        ''' Lets .NET code wrap an existing Basic BasicFunctions, so COM calls to
        ''' gSetDatumPalettenVerarbeitet reach that same instance.
        ''' </summary>
        Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions
            Return _realObject
        End Function

        Public ReadOnly Property gbChargeExist(ByVal man As OLSysIInterop90.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As Boolean Implements draroRel.BasicFunctions.gbChargeExist
            Get
                ' Each string argument goes through HandleString before it is forwarded;
                ' auspraegungId and the Mandant need no such step.
                Renlarex.Core.Tools.COMInteropHelper.HandleString(artikel)
                Renlarex.Core.Tools.COMInteropHelper.HandleString(charge)

                ' The COM Mandant is cast to the interop class and unwrapped with GetRealObject,
                ' so the shared ChargeExist receives the underlying Mandant object rather than the
                ' COM wrapper.
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ChargeExist(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), artikel, auspraegungId, charge)
            End Get
        End Property

        Public ReadOnly Property gbSeriennummerExist(ByVal man As OLSysIInterop90.Mandant, ByVal artikel As String, ByVal auspraegungID As Integer, ByVal seriennummer As String) As Boolean Implements draroRel.BasicFunctions.gbSeriennummerExist
            Get
                Renlarex.Core.Tools.COMInteropHelper.HandleString(artikel)
                Renlarex.Core.Tools.COMInteropHelper.HandleString(seriennummer)

                ' This follows the same order as gbChargeExist: HandleString on both strings, then
                ' an unwrapped Mandant to the shared SeriennummerExist.
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.SeriennummerExist(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), artikel, auspraegungID, seriennummer)
            End Get
        End Property

        ''' <summary>
        ''' Members that take only a Mandant skip HandleString and return whatever the shared method
        ''' returns, with no conversion.
        ''' </summary>
        Public ReadOnly Property gsVarianteProduktion(ByVal man As OLSysIInterop90.Mandant) As String Implements draroRel.BasicFunctions.gsVarianteProduktion
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetVarianteProduktion(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject())
            End Get
        End Property

        Public ReadOnly Property glBetriebsnummer(ByVal man As OLSysIInterop90.Mandant) As Integer Implements draroRel.BasicFunctions.glBetriebsnummer
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.Betriebsnummer(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject())
            End Get
        End Property

        Public ReadOnly Property glCurrentSchichtID(ByVal man As OLSysIInterop90.Mandant) As Integer Implements draroRel.BasicFunctions.glCurrentSchichtID
            Get
                ' The current shift is looked up fresh on every read, because nothing is cached in
                ' this wrapper.
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtID(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject())
            End Get
        End Property

        Public ReadOnly Property gnCurrentSchichtArt(ByVal man As OLSysIInterop90.Mandant) As Short Implements draroRel.BasicFunctions.gnCurrentSchichtArt
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtArt(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject())
            End Get
        End Property

        Public ReadOnly Property gnCurrentSchichtNummer(ByVal man As OLSysIInterop90.Mandant) As Short Implements draroRel.BasicFunctions.gnCurrentSchichtNummer
            Get
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtNummer(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject())
            End Get
        End Property

        Public ReadOnly Property gdtGetDatumPalettenVerarbeitet(ByVal man As OLSysIInterop90.Mandant, ByVal verursacher As String) As Date Implements draroRel.BasicFunctions.gdtGetDatumPalettenVerarbeitet
            Get
                ' Reads through the shared method, while gSetDatumPalettenVerarbeitet writes
                ' through the wrapped instance; verursacher is forwarded here without
                ' HandleString.
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetDatumPalettenVerarbeitet(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), verursacher)
            End Get
        End Property

        ''' <summary>
        ''' Private, so this member is reachable only through the draroRel.BasicFunctions interface,
        ''' not on the class itself.
        ''' </summary>
        Private ReadOnly Property gsReplaceBezVersandeinheit(ByVal man As OLSysIInterop90.Mandant, ByVal expression As String) As String Implements draroRel.BasicFunctions.gsReplaceBezVersandeinheit
            Get
                ' expression is forwarded to ReplaceBezRueckverfolgbarkeitPlatzhalter, whose name
                ' differs from this member, without HandleString.
                Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), expression)
            End Get
        End Property

        Public Function gsTableFertigungsauftraege(ByVal man As OLSysIInterop90.Mandant, Optional ByVal varianteProduktion As String = "") As String Implements draroRel.BasicFunctions.gsTableFertigungsauftraege
            ' When a COM client omits varianteProduktion, the optional default applies, and
            ' HandleString then runs on that value.
            Renlarex.Core.Tools.COMInteropHelper.HandleString(varianteProduktion)

            Dim result As String = String.Empty
            Renlarex.Core.Tools.COMInteropHelper.HandleString(result)

            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.TableFertigungsauftraege(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), varianteProduktion)
        End Function

        Public Sub gSetDatumPalettenVerarbeitet(ByVal man As OLSysIInterop90.Mandant, ByVal verursacher As String, ByVal datum As Date) Implements draroRel.BasicFunctions.gSetDatumPalettenVerarbeitet
            Renlarex.Core.Tools.COMInteropHelper.HandleString(verursacher)

            ' This is the only instance call in the class, so the wrapped object receives it. Read
            ' the date back with gdtGetDatumPalettenVerarbeitet using the same verursacher.
            _realObject.SetDatumPalettenVerarbeitet(CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), verursacher, datum)
        End Sub

        ''' <summary>
        ''' nIncrement defaults to 1 when a COM caller omits it and, being Short, lies between
        ''' -32768 and 32767. Unlike the other counter members, this one forwards to the Integration
        ''' BasicFunctions, not the RENROZO Basic one.
        ''' </summary>
        Public Function glGetBelnetorTan(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKey As String, Optional ByVal nIncrement As Short = 1) As Integer Implements draroRel.BasicFunctions.glGetBelnetorTan
            Renlarex.Core.Tools.COMInteropHelper.HandleString(sKey)

            Return belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), sKey, nIncrement)
        End Function

        ''' <summary>
        ''' The same sKey and nIncrement handling as glGetBelnetorTan, forwarded to the batch number
        ''' counter.
        ''' </summary>
        Public Function glGetChargenTan(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKey As String, Optional ByVal nIncrement As Short = 1) As Integer Implements draroRel.BasicFunctions.glGetChargenTan
            Renlarex.Core.Tools.COMInteropHelper.HandleString(sKey)

            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetChargenTan(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), sKey, nIncrement)
        End Function

        Public Function glGetPalettenTan(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKey As String, Optional ByVal nIncrement As Short = 1) As Integer Implements draroRel.BasicFunctions.glGetPalettenTan
            Renlarex.Core.Tools.COMInteropHelper.HandleString(sKey)

            ' Uses the same sKey and nIncrement handling as glGetBelnetorTan, forwarded to
            ' GetPalettenTan.
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetPalettenTan(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), sKey, nIncrement)
        End Function

        Public Function glGetSeriennummernTan(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKey As String, Optional ByVal nIncrement As Short = 1) As Integer Implements draroRel.BasicFunctions.glGetSeriennummernTan
            Renlarex.Core.Tools.COMInteropHelper.HandleString(sKey)

            ' Forwarded to GetSeriennummernTan with the same argument handling as the other
            ' counter members.
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetSeriennummernTan(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), sKey, nIncrement)
        End Function

        ''' <summary>
        ''' oFaBeleg must be the Renlarex FaBeleg interop class, or CType throws InvalidCastException.
        ''' No string arguments here, so HandleString is not needed.
        ''' </summary>
        Public Sub gRefreshAenderungsinfoFaBeleg(ByVal oMan As OLSysIInterop90.Mandant, ByVal oFaBeleg As OLPpsIFa90.FaBeleg) Implements draroRel.BasicFunctions.gRefreshAenderungsinfoFaBeleg
            ' Both arguments are unwrapped before the call, so the shared
            ' RefreshAenderungsinfoFaBeleg works on the underlying objects and returns nothing to
            ' the COM caller.
            belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.RefreshAenderungsinfoFaBeleg(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), CType(oFaBeleg, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Interop90.FaBeleg).GetRealObject())
        End Sub

        ''' <summary>
        ''' etikettenTyp is the COM enum from draroRel and is passed on without any mapping.
        ''' </summary>
        Public Function EtikttenPartnerPackages(ByVal man As OLSysIInterop90.Mandant, ByVal etikettenTyp As _
                draroRel.abaETIKETT_TYPEN) As String Implements _
        draroRel.BasicFunctions.EtikttenPartnerPackages
            ' Returns the shared method's string unchanged; there are no string arguments, so
            ' HandleString is not called.
            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.EtikttenPartnerPackages( _
                CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), etikettenTyp)
        End Function

        Public Function gsEtikettenListeAppDesigner(ByVal man As OLSysIInterop90.Mandant, ByVal etikettenTyp As _
        draroRel.abaETIKETT_TYPEN, ByVal separator As String) As String Implements _
        draroRel.BasicFunctions.gsEtikettenListeAppDesigner

            ' Only separator passes through HandleString; etikettenTyp is forwarded as the COM
            ' enum, as in EtikttenPartnerPackages.
            renlarex.core.tools.COMInteropHelper.HandleString(separator)

            Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.EtikettenListeAppDesigner( _
                CType(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), etikettenTyp, separator)
        End Function


    End Class

    ''' <summary>
    ''' Registered under the ProgId draroRel.ILicProvider, not the class name. COM clients create it
    ''' by that ProgId, so renaming the class does not affect them, but changing the attribute does.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("draroRel.ILicProvider"), _
    System.Runtime.InteropServices.ComDefaultInterface(GetType(draroRel._ILicProvider)), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
    System.Runtime.InteropServices.Guid("450f1415-3f79-47c2-9adb-e03c45f3225a")> _
    Public Class abaLicProvider
        Implements draroRel.ILicProvider

        ''' <summary>
        ''' No GetRealObject exists here, so the instance set by either constructor cannot be
        ''' reached from outside.
        ''' </summary>
        Private _realObject As LicenseProvider
        Public Sub New(ByVal realObject As LicenseProvider)
            _realObject = realObject
        End Sub
        Public Sub New()
            ' COM uses this constructor when it creates the object by ProgId.
            _realObject = New LicenseProvider()
        End Sub

        Public Sub LicenzeEdit(ByVal oMan As OLSysIInterop90.Mandant, ByVal lSecurityApp As draroRel.SECURITY_APPS, ByVal oErrors As OLSysIInterop90.ErrorCollection) Implements draroRel.ILicProvider.LicenzeEdit
            ' Calls the shared LicenzeEdit, so _realObject plays no part. Both the Mandant and the
            ' ErrorCollection must be the Renlarex interop classes, or CType throws.
            LicenseProvider.LicenzeEdit(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject(), lSecurityApp, CType(oErrors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject())
        End Sub
    End Class

End Namespace
