' The interfaces and enums of the COM type library draroRel (the old "Rückverfolgbarkeit Basic" DLL) that the classes of
' belnetor.OfficeLine.Wawi.RENROZO.Basic.Interop implement, which no folder declares besides SECURITY_APPS: each coclass
' interface (abaEnum, BasicFunctions, ...) inherits its default interface (_abaEnum, _BasicFunctions, ...), members as
' the classes implement them.
Imports System.Runtime.InteropServices

Namespace draroRel

    ''' <summary>
    ''' Backed by Short, so the two label types travel as 16-bit values. They are the etikettenTyp
    ''' argument of EtikttenPartnerPackages and gsEtikettenListeAppDesigner below.
    ''' </summary>
    <ComVisible(True)> _
    Public Enum abaETIKETT_TYPEN As Short
        PalettenEti = 0
        ChargenEti = 1
    End Enum
    ' the release states 182's batch classes hand to COM clients, numbered as 011's abaFREIGABE_STATUS
    Public Enum abaFREIGABE_STATUS As Short
        ''' <summary>
        ''' Zero is UNBEKANNT, so a field of this enum that was never assigned reads as unknown
        ''' rather than as a real release state.
        ''' </summary>
        UNBEKANNT = 0
        GESPERRT = 1
        UNBEPROBT = 2
        FREIGEGEBEN = 3
        SONDERFREIGABE = 4
    End Enum

    ''' <summary>
    ''' Every member is a parameterless read-only string, so COM clients can read these values but
    ''' never set them through this interface.
    ''' </summary>
    Public Interface _abaEnum
        ReadOnly Property VAR_PROD_KEINE_PPS() As String
        ReadOnly Property VAR_PROD_BAUKNECHT() As String
        ReadOnly Property VAR_PROD_INTERNE_FA() As String
        ReadOnly Property TABLE_FA_BELEGE_PPS() As String
        ReadOnly Property TABLE_FA_BELEGE_PPS_KEINE() As String
        ReadOnly Property ETIKETTENTYP_SPOOLER_PALETTENETIKETT() As String
        ReadOnly Property ETIKETTENTYP_SPOOLER_PALETTENETIKETT_BEZEICHNUNG() As String
        ReadOnly Property ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR() As String
        ReadOnly Property ETIKETTENTYP_SPOOLER_CHARGENENETIKETT_LABOR_BEZEICHNUNG() As String
    End Interface
    Public Interface abaEnum
        Inherits _abaEnum
    End Interface

    ''' <summary>
    ''' The value and bHasValue are separate members, so callers should test bHasValue before
    ''' reading cCurValue. The interface itself sets no rule for what the value holds while
    ''' bHasValue is False.
    ''' </summary>
    Public Interface _abaNullableCur
        Sub Clear()
        ReadOnly Property bHasValue() As Boolean
        Property cCurValue() As Decimal
    End Interface
    Public Interface abaNullableCur
        Inherits _abaNullableCur
    End Interface

    Public Interface _abaNullableDate
        Sub Clear()
        ReadOnly Property bHasValue() As Boolean
        Property dtDateValue() As Date
    End Interface
    Public Interface abaNullableDate
        Inherits _abaNullableDate
    End Interface

    Public Interface _abaNullableVar
        Sub Clear()
        ReadOnly Property bHasValue() As Boolean
        Property vntValue() As Object
        ''' <summary>
        ''' A COM Object property has both a Let and a Set accessor, but a .NET property can carry
        ''' only one setter, so the Let form is declared here as its own method.
        ''' </summary>
        Sub let_vntValue(ByVal Param As Object)
    End Interface
    Public Interface abaNullableVar
        Inherits _abaNullableVar
    End Interface

    Public Interface _BasicFunctions
        ''' <summary>
        ''' Parameterised read-only properties reach COM as property gets with arguments, so callers
        ''' pass the mandant, article, variant id and lot or serial number just as they would to a
        ''' function.
        ''' </summary>
        ReadOnly Property gbChargeExist(ByVal man As OLSysIInterop90.Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As Boolean
        ReadOnly Property gbSeriennummerExist(ByVal man As OLSysIInterop90.Mandant, ByVal artikel As String, ByVal auspraegungID As Integer, ByVal seriennummer As String) As Boolean
        ReadOnly Property gsVarianteProduktion(ByVal man As OLSysIInterop90.Mandant) As String
        ReadOnly Property glBetriebsnummer(ByVal man As OLSysIInterop90.Mandant) As Integer
        ReadOnly Property glCurrentSchichtID(ByVal man As OLSysIInterop90.Mandant) As Integer
        ReadOnly Property gnCurrentSchichtArt(ByVal man As OLSysIInterop90.Mandant) As Short
        ReadOnly Property gnCurrentSchichtNummer(ByVal man As OLSysIInterop90.Mandant) As Short
        ''' <summary>
        ''' Together with gSetDatumPalettenVerarbeitet, this forms a read and write pair keyed by
        ''' the same man and verursacher arguments.
        ''' </summary>
        ReadOnly Property gdtGetDatumPalettenVerarbeitet(ByVal man As OLSysIInterop90.Mandant, ByVal verursacher As String) As Date
        ReadOnly Property gsReplaceBezVersandeinheit(ByVal man As OLSysIInterop90.Mandant, ByVal expression As String) As String
        Function gsTableFertigungsauftraege(ByVal man As OLSysIInterop90.Mandant, Optional ByVal varianteProduktion As String = "") As String
        Sub gSetDatumPalettenVerarbeitet(ByVal man As OLSysIInterop90.Mandant, ByVal verursacher As String, ByVal datum As Date)
        ''' <summary>
        ''' The optional increment defaults to 1 in the type library, so a caller that omits it
        ''' passes 1. The four Tan functions share this signature and differ only in name.
        ''' </summary>
        Function glGetBelnetorTan(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKey As String, Optional ByVal nIncrement As Short = 1) As Integer
        Function glGetChargenTan(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKey As String, Optional ByVal nIncrement As Short = 1) As Integer
        Function glGetPalettenTan(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKey As String, Optional ByVal nIncrement As Short = 1) As Integer
        Function glGetSeriennummernTan(ByVal oMan As OLSysIInterop90.Mandant, ByVal sKey As String, Optional ByVal nIncrement As Short = 1) As Integer
        Sub gRefreshAenderungsinfoFaBeleg(ByVal oMan As OLSysIInterop90.Mandant, ByVal oFaBeleg As OLPpsIFa90.FaBeleg)
        Function EtikttenPartnerPackages(ByVal man As OLSysIInterop90.Mandant, ByVal etikettenTyp As abaETIKETT_TYPEN) As String
        Function gsEtikettenListeAppDesigner(ByVal man As OLSysIInterop90.Mandant, ByVal etikettenTyp As abaETIKETT_TYPEN, ByVal separator As String) As String
    End Interface
    Public Interface BasicFunctions
        Inherits _BasicFunctions
    End Interface

    Public Interface _ILicProvider
        ''' <summary>
        ''' As a Sub, this returns no result, and the caller passes in the error collection, which
        ''' is the only error-typed argument.
        ''' </summary>
        Sub LicenzeEdit(ByVal oMan As OLSysIInterop90.Mandant, ByVal lSecurityApp As SECURITY_APPS, ByVal oErrors As OLSysIInterop90.ErrorCollection)
    End Interface
    Public Interface ILicProvider
        Inherits _ILicProvider
    End Interface

End Namespace
