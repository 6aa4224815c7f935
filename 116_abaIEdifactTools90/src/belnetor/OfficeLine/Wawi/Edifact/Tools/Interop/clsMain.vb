' Forwards every member of the COM interface _clsMain to a single managed EDIFACT tools object
' held in realObject. Properties read and write that object's members one to one, and the indexed
' Double amount setters convert with CDec first. Methods pass string arguments through
' COMInteropHelper.HandleString, unwrap document, position, client, user-field and EDI record
' objects with GetRealObject, and then call the managed method. Results come back as returned,
' except that BelegpositionenLoeschen and GetNewAbfBeleg wrap documents in new interop wrappers.
' Values a COM client sets through the properties therefore sit on the same object that the record
' and output methods run on.
Imports obvetorIEdifactSR90
Imports belnetor.OfficeLine.Wawi.Edifact.SR.Interop
Imports obvetorIEdifactZA90
Imports belnetor.OfficeLine.Wawi.Edifact.ZA.Interop
Imports obvetorIEdifactIV90
Imports belnetor.OfficeLine.Wawi.Edifact.IV.Interop
Imports obvetorIEdifactIL90
Imports belnetor.OfficeLine.Wawi.Edifact.IL.Interop
Imports obvetorIEdifactIO90
Imports belnetor.OfficeLine.Wawi.Edifact.IO.Interop
Imports belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop
Imports obvetorIEdifactBest90
Imports obvetorIEdifactBE90
Imports belnetor.OfficeLine.Wawi.Edifact.BE.Interop
Imports belnetor.OfficeLine.Wawi.Edifact.Tools
Imports Renlarex.Core.Tools


Namespace belnetor.OfficeLine.Wawi.Edifact.Tools.Interop
''' <summary>
''' ''clsMain Klasse für EDIFACT-Tools
''' </summary>
<System.Runtime.InteropServices.ProgId("obvetorIEdifactTools90.clsMain"), System.Runtime.InteropServices.ComDefaultInterface(GetType(obvetorIEdifactTools90._clsMain)), System.Runtime.InteropServices.Guid("140d0de3-9dd8-4dfc-886a-8350066a2b49"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class clsMain
    Implements obvetorIEdifactTools90.clsMain
    ''' <summary>
    ''' This is the COM wrapper around the managed Tools.clsMain. It holds no state of its own:
    ''' every property and method reads, writes or calls realObject. Two wrappers built over the
    ''' same managed object therefore share all values. The ProgId and Guid in the attributes above
    ''' identify the class to COM clients, and clients created by that ProgId depend on them staying
    ''' the same. With ClassInterfaceType.None, COM sees only members that implement _clsMain.
    ''' Several COM names differ from the managed members they map to, for example ReliNr to
    ''' ReliNummer, AdresseAusKto to AdresseAusKonto, KundenNr1 to KundenNummer1_1, gsOpenParameters
    ''' to OpenParameters and gReset to EDIReset.
    ''' </summary>
    Dim realObject As belnetor.OfficeLine.Wawi.Edifact.Tools.clsMain
    ''' <summary>
    ''' This constructor wraps an existing managed object instead of creating one. It does no
    ''' Nothing check: if Nothing is passed here, every later member throws NullReferenceException
    ''' on first use.
    ''' </summary>
    Public Sub New(ByVal realObject As belnetor.OfficeLine.Wawi.Edifact.Tools.clsMain)
        ' Only the two constructors ever assign realObject. Whatever object is passed here stays
        ' the single target of every forwarded property and method for the wrapper's whole
        ' lifetime.
        Me.realObject = realObject
    End Sub
    ''' <summary>
    ''' COM activation through the ProgId uses this parameterless constructor. Each COM-created
    ''' instance gets its own new managed object, so values set through one instance are not visible
    ''' through another.
    ''' </summary>
    Public Sub New()
        ' The managed object is created here at activation time, so any work its parameterless
        ' constructor does happens before the first property or method is used.
        Me.realObject = New belnetor.OfficeLine.Wawi.Edifact.Tools.clsMain()
    End Sub
    ''' <summary>
    ''' This member implements no _clsMain member, and the class interface is None. As a result, COM
    ''' clients cannot reach it, and only managed code can use it to get at the wrapped object.
    ''' </summary>
    Public Function GetRealObject() As belnetor.OfficeLine.Wawi.Edifact.Tools.clsMain
        ' The function hands out realObject as it is. Managed code that holds this wrapper can
        ' then reach members _clsMain does not expose, such as the underscored members the
        ' properties below forward to.
        GetRealObject = realObject
    End Function
    ''' <summary>
    ''' The Short index is passed through without a range check in the wrapper. How an index outside
    ''' the managed array is handled is left to realObject. The same applies to every indexed
    ''' property below.
    ''' </summary>
    Public Property EDIFehlerVektor(ByVal index As Short) As Integer Implements obvetorIEdifactTools90._clsMain.EDIFehlerVektor
        Get
            ' The getter reads the managed element at the same Short index, and the Integer result
            ' passes through with no conversion written here.
            EDIFehlerVektor = realObject.EDIFehlerVektor(index)
        End Get
        Set(ByVal value As Integer)
            ' The element is written straight to realObject, the same object that
            ' EDIFehlerZuweisen and EDIFehlerLoeschenAlle further down run on. The wrapper holds
            ' no copy of the error vector.
            realObject.EDIFehlerVektor(index) = value
        End Set
    End Property
    ''' <summary>
    ''' Both the index and the value are 16-bit Shorts, so a COM caller can pass no number above
    ''' 32767 for either.
    ''' </summary>
    Public Property ReliSteuercode(ByVal index As Short) As Short Implements obvetorIEdifactTools90._clsMain.ReliSteuercode
        Get
            ReliSteuercode = realObject.ReliSteuercode(index)
        End Get
        Set(ByVal value As Short)
            realObject.ReliSteuercode(index) = value
        End Set
    End Property
    Public Property ReliMwBetrag(ByVal index As Short) As Double Implements obvetorIEdifactTools90._clsMain.ReliMwBetrag
        Get
            ' The getter hands the value to COM as Double, so any value read back carries at most
            ' Double precision.
            ReliMwBetrag = realObject.ReliMwBetrag(index)
        End Get
        Set(ByVal value As Double)
            ' COM hands amounts over as Double; CDec converts them before they reach the managed
            ' object. The conversion keeps at most 15 significant digits, so the Double 0.1 + 0.2,
            ' stored as 0.30000000000000004, arrives as 0.3. NaN, infinity, or a magnitude above
            ' Decimal.MaxValue (about 7.9E28) throws OverflowException before the setter is
            ' called, so the managed value stays unchanged.
            realObject.ReliMwBetrag(index) = CDec(value)
        End Set
    End Property
    ''' <summary>
    ''' ReliMwBetrag and ReliMwPflichtBetrag are two separate indexed members. Filling both for the
    ''' same index takes two calls, and the wrapper does not derive one from the other.
    ''' </summary>
    Public Property ReliMwPflichtBetrag(ByVal index As Short) As Double Implements obvetorIEdifactTools90._clsMain.ReliMwPflichtBetrag
        Get
            ReliMwPflichtBetrag = realObject.ReliMwPflichtBetrag(index)
        End Get
        Set(ByVal value As Double)
            ' This uses the same CDec step as ReliMwBetrag, with the same 15-digit rounding and
            ' the same OverflowException for NaN, infinity or values beyond the Decimal range.
            realObject.ReliMwPflichtBetrag(index) = CDec(value)
        End Set
    End Property
    Public Property Warenbetragswert(ByVal index As Short) As Double Implements obvetorIEdifactTools90._clsMain.Warenbetragswert
        Get
            ' Like the other indexed amounts, the read side has no CDec step. The assignment
            ' converts whatever the managed member returns to the Double result where needed.
            Warenbetragswert = realObject.Warenbetragswert(index)
        End Get
        Set(ByVal value As Double)
            ' This uses the same CDec conversion as the other indexed amounts. A Double of 1E29
            ' throws OverflowException here instead of being stored.
            realObject.Warenbetragswert(index) = CDec(value)
        End Set
    End Property
    ''' <summary>
    ''' RGSteuercode, RGRabattBetrag and RGRabattBasis form a group indexed by Short, next to the
    ''' Reli group above. The wrapper keeps no link between the groups and forwards each index on
    ''' its own.
    ''' </summary>
    Public Property RGSteuercode(ByVal index As Short) As Short Implements obvetorIEdifactTools90._clsMain.RGSteuercode
        Get
            RGSteuercode = realObject.RGSteuercode(index)
        End Get
        Set(ByVal value As Short)
            realObject.RGSteuercode(index) = value
        End Set
    End Property
    Public Property RGRabattBetrag(ByVal index As Short) As Double Implements obvetorIEdifactTools90._clsMain.RGRabattBetrag
        Get
            ' Reading returns the value as it was stored after the setter's CDec step. A discount
            ' written as 12.345678901234567 therefore comes back as 12.3456789012346, not as the
            ' original Double.
            RGRabattBetrag = realObject.RGRabattBetrag(index)
        End Get
        Set(ByVal value As Double)
            ' This uses the same CDec step: a discount of 12.345678901234567 arrives as
            ' 12.3456789012346.
            realObject.RGRabattBetrag(index) = CDec(value)
        End Set
    End Property
    Public Property RGRabattBasis(ByVal index As Short) As Double Implements obvetorIEdifactTools90._clsMain.RGRabattBasis
        Get
            RGRabattBasis = realObject.RGRabattBasis(index)
        End Get
        Set(ByVal value As Double)
            ' This uses the same CDec conversion as RGRabattBetrag, so a basis and its discount
            ' amount are rounded the same way.
            realObject.RGRabattBasis(index) = CDec(value)
        End Set
    End Property
    Public Property nGlobalVersion() As Short Implements obvetorIEdifactTools90._clsMain.nGlobalVersion
        Get
            ' nGlobalVersion reads the managed member _globalVersion directly. The setter below
            ' has no range check, so any Short, including zero or a negative value, reaches the
            ' managed object.
            nGlobalVersion = realObject._globalVersion
        End Get
        Set(ByVal value As Short)
            realObject._globalVersion = value
        End Set
    End Property
    Public Property nProgrammversion() As Short Implements obvetorIEdifactTools90._clsMain.nProgrammversion
        Get
            ' nProgrammversion works like nGlobalVersion: it maps to _programmversion with no
            ' check. The two version numbers are kept in separate members and never compared here.
            nProgrammversion = realObject._programmversion
        End Get
        Set(ByVal value As Short)
            realObject._programmversion = value
        End Set
    End Property
    Public Property sProtokollName() As String Implements obvetorIEdifactTools90._clsMain.sProtokollName
        Get
            ' sProtokollName maps to _protokollName, which is a different member from
            ' ProtokollName1 further down. This wrapper never copies one into the other.
            sProtokollName = realObject._protokollName
        End Get
        Set(ByVal value As String)
            ' String property setters never call COMInteropHelper.HandleString, unlike the string
            ' parameters of the methods further down. Whatever string COM delivers, including
            ' Nothing, is stored unchanged.
            realObject._protokollName = value
        End Set
    End Property
    Public Property sGlobalVersandeinheit() As String Implements obvetorIEdifactTools90._clsMain.sGlobalVersandeinheit
        Get
            ' The shipping unit set here stays on realObject. dWertabaVKPalettenPos and
            ' sWertabaVKPalettenPos take their own sVersandeinheit argument, and the wrapper does
            ' not fill that argument from this property.
            sGlobalVersandeinheit = realObject._globalVersandeinheit
        End Get
        Set(ByVal value As String)
            realObject._globalVersandeinheit = value
        End Set
    End Property
    Public Property NameUserEDIEANEinzel() As String Implements obvetorIEdifactTools90._clsMain.NameUserEDIEANEinzel
        Get
            NameUserEDIEANEinzel = realObject.NameUserEDIEANEinzel
        End Get
        Set(ByVal value As String)
            realObject.NameUserEDIEANEinzel = value
        End Set
    End Property

    ''' <summary>
    ''' testID and the two Testreport properties map to managed members with different names:
    ''' nDateinummerTestreport goes to DateinummerTestreport, and sDateinameTestreport goes to the
    ''' underscored _dateinameTestreport.
    ''' </summary>
    Public Property testID As Integer Implements obvetorIEdifactTools90._clsMain.testID
        Get
            Return realObject.testID
        End Get
        Set(value As Integer)
            realObject.testID = value
        End Set
    End Property
    Public Property nDateinummerTestreport As Short Implements obvetorIEdifactTools90._clsMain.nDateinummerTestreport
        Get
            Return realObject.DateinummerTestreport
        End Get
        Set(value As Short)
            realObject.DateinummerTestreport = value
        End Set
    End Property
    Public Property sDateinameTestreport() As String Implements obvetorIEdifactTools90._clsMain.sDateinameTestreport
        Get
            Return realObject._dateinameTestreport
        End Get
        Set(value As String)
            realObject._dateinameTestreport = value
        End Set
    End Property
    ''' <summary>
    ''' EDIFehler, EDIFehlerSumme, EDIFehlerIndex and the EDIFehlerVektor array are separate managed
    ''' members. The wrapper keeps no sum or index of its own, so setting EDIFehler here changes
    ''' EDIFehlerSumme only if managed code does so.
    ''' </summary>
    Public Property EDIFehler As Integer Implements obvetorIEdifactTools90._clsMain.EDIFehler
        Get
            Return realObject.EDIFehler
        End Get
        Set(value As Integer)
            realObject.EDIFehler = value
        End Set
    End Property
    Public Property EDIFehlerSumme As Integer Implements obvetorIEdifactTools90._clsMain.EDIFehlerSumme
        Get
            Return realObject.EDIFehlerSumme
        End Get
        Set(value As Integer)
            realObject.EDIFehlerSumme = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the methods further down, this property does no cast and no GetRealObject. The
    ''' document reference is handed to the managed Beleg property as it arrives, and the getter
    ''' returns whatever that property holds. oZKD, opos, oSteuer, oZuschlag and oStck below follow
    ''' the same pattern.
    ''' </summary>
    Public Property oBeleg() As OLAbfIBeleg90.AbfBeleg Implements obvetorIEdifactTools90._clsMain.oBeleg
        Get
            oBeleg = realObject.Beleg
        End Get
        Set(value As OLAbfIBeleg90.AbfBeleg)
            ' A document stored here stays the COM-facing object. AusgabeSatzEDI1,
            ' KonvertierterWert and the other document methods below instead pass the unwrapped
            ' managed document to realObject.
            realObject.Beleg = value
        End Set
    End Property
    Public Property oZKD() As OLAbfIBeleg90.AbfBelegZKD Implements obvetorIEdifactTools90._clsMain.oZKD
        Get
            oZKD = realObject.ZKD
        End Get
        Set(value As OLAbfIBeleg90.AbfBelegZKD)
            realObject.ZKD = value
        End Set
    End Property
    Public Property opos() As OLAbfIBeleg90.AbfBelegPosition Implements obvetorIEdifactTools90._clsMain.opos
        Get
            opos = realObject.Pos
        End Get
        Set(ByVal value As OLAbfIBeleg90.AbfBelegPosition)
            ' The position stored through opos is independent of PosIndex, aktuellePos and
            ' aktuelleStk below. The wrapper sets none of these from the others.
            realObject.Pos = value
        End Set
    End Property
    Public Property oSteuer() As OLAbfIBeleg90.AbfBelegSteuer Implements obvetorIEdifactTools90._clsMain.oSteuer
        Get
            oSteuer = realObject.Steuer
        End Get
        Set(ByVal value As OLAbfIBeleg90.AbfBelegSteuer)
            realObject.Steuer = value
        End Set
    End Property
    Public Property oZuschlag() As OLAbfIBeleg90.AbfBelegZuschlag Implements obvetorIEdifactTools90._clsMain.oZuschlag
        Get
            oZuschlag = realObject.Zuschlag
        End Get
        Set(ByVal value As OLAbfIBeleg90.AbfBelegZuschlag)
            realObject.Zuschlag = value
        End Set
    End Property
    Public Property oStck() As OLAbfIBeleg90.AbfBelegStueckliste Implements obvetorIEdifactTools90._clsMain.oStck
        Get
            oStck = realObject.Stck
        End Get
        Set(ByVal value As OLAbfIBeleg90.AbfBelegStueckliste)
            realObject.Stck = value
        End Set
    End Property
    Public Property UPOSKennzeichen() As Short Implements obvetorIEdifactTools90._clsMain.UPOSKennzeichen
        Get
            UPOSKennzeichen = realObject.UPOSKennzeichen
        End Get
        Set(ByVal value As Short)
            realObject.UPOSKennzeichen = value
        End Set
    End Property
    ''' <summary>
    ''' PosIndex is a 32-bit Integer, while aktuellePos, aktuelleStk and aktuellerZuschlag are
    ''' 16-bit Shorts. Of these counters, only PosIndex can carry a value above 32767 across this
    ''' interface.
    ''' </summary>
    Public Property PosIndex As Integer Implements obvetorIEdifactTools90._clsMain.PosIndex
        Get
            Return realObject.PosIndex
        End Get
        Set(value As Integer)
            realObject.PosIndex = value
        End Set
    End Property
    Public Property aktuellePos As Short Implements obvetorIEdifactTools90._clsMain.aktuellePos
        Get
            Return realObject.aktuellePos
        End Get
        Set(value As Short)
            realObject.aktuellePos = value
        End Set
    End Property

    Public Property aktuelleStk As Short Implements obvetorIEdifactTools90._clsMain.aktuelleStk
        Get
            Return realObject.aktuelleStk
        End Get
        Set(value As Short)
            realObject.aktuelleStk = value
        End Set
    End Property
    Public Property aktuellerZuschlag As Short Implements obvetorIEdifactTools90._clsMain.aktuellerZuschlag
        Get
            aktuellerZuschlag = realObject.aktuellerZuschlag
        End Get
        Set(ByVal value As Short)
            realObject.aktuellerZuschlag = value
        End Set
    End Property
    Public Property eigeneILN() As String Implements obvetorIEdifactTools90._clsMain.eigeneILN
        Get
            ' eigeneILN and eigeneAPI only store strings. The eigeneAdresse method below takes its
            ' own Short selector, and the wrapper does not feed it from these properties.
            eigeneILN = realObject.eigeneILN
        End Get
        Set(ByVal value As String)
            realObject.eigeneILN = value
        End Set
    End Property
    Public Property eigeneAPI() As String Implements obvetorIEdifactTools90._clsMain.eigeneAPI
        Get
            eigeneAPI = realObject.eigeneAPI
        End Get
        Set(ByVal value As String)
            realObject.eigeneAPI = value
        End Set
    End Property
    Public Property Relirabatt() As Double Implements obvetorIEdifactTools90._clsMain.Relirabatt
        Get
            Relirabatt = realObject.Relirabatt
        End Get
        Set(ByVal value As Double)
            ' Unlike the indexed amounts above, this value is assigned without the explicit CDec.
            ' Any conversion the managed property type needs happens implicitly here.
            realObject.Relirabatt = value
        End Set
    End Property
    ''' <summary>
    ''' The partner identifiers ILNZahlungsleistender, UIDPartner, SteuernummerPartner and
    ''' ILNRgEmpfaenger are plain string pass-throughs. The wrapper does no trimming, length check
    ''' or format check on them.
    ''' </summary>
    Public Property ILNZahlungsleistender() As String Implements obvetorIEdifactTools90._clsMain.ILNZahlungsleistender
        Get
            ILNZahlungsleistender = realObject.ILNZahlungsleistender
        End Get
        Set(ByVal value As String)
            realObject.ILNZahlungsleistender = value
        End Set
    End Property
    Public Property UIDPartner() As String Implements obvetorIEdifactTools90._clsMain.UIDPartner
        Get
            UIDPartner = realObject.UIDPartner
        End Get
        Set(ByVal value As String)
            realObject.UIDPartner = value
        End Set
    End Property
    Public Property SteuernummerPartner() As String Implements obvetorIEdifactTools90._clsMain.SteuernummerPartner
        Get
            SteuernummerPartner = realObject.SteuernummerPartner
        End Get
        Set(ByVal value As String)
            realObject.SteuernummerPartner = value
        End Set
    End Property
    Public Property ILNRgEmpfaenger() As String Implements obvetorIEdifactTools90._clsMain.ILNRgEmpfaenger
        Get
            ILNRgEmpfaenger = realObject.ILNRgEmpfaenger
        End Get
        Set(ByVal value As String)
            realObject.ILNRgEmpfaenger = value
        End Set
    End Property
    Public Property Abkommensnummer() As Short Implements obvetorIEdifactTools90._clsMain.Abkommensnummer
        Get
            ' The agreement number is a Short, so it is limited to the range from -32768 to 32767
            ' at this boundary.
            Abkommensnummer = realObject.Abkommensnummer
        End Get
        Set(ByVal value As Short)
            realObject.Abkommensnummer = value
        End Set
    End Property
    Public Property Abkommensdatum() As String Implements obvetorIEdifactTools90._clsMain.Abkommensdatum
        Get
            ' The agreement date travels as a String, not a Date, so the wrapper does no date
            ' parsing or validation. Any text, including an empty one, is stored.
            Abkommensdatum = realObject.Abkommensdatum
        End Get
        Set(ByVal value As String)
            realObject.Abkommensdatum = value
        End Set
    End Property
    Public Property ReliNr() As String Implements obvetorIEdifactTools90._clsMain.ReliNr
        Get
            ReliNr = realObject.ReliNummer
        End Get
        Set(ByVal value As String)
            realObject.ReliNummer = value
        End Set
    End Property
    Public Property ReliEndbetrag() As Double Implements obvetorIEdifactTools90._clsMain.ReliEndbetrag
        Get
            ReliEndbetrag = realObject.ReliEndbetrag
        End Get
        Set(ByVal value As Double)
            realObject.ReliEndbetrag = value
        End Set
    End Property
    ''' <summary>
    ''' LieferantenNR, LieferantenNRADR, LiefNR100 and sLieferantenNRPartnerGrundlagen are four
    ''' separate supplier-number members. The wrapper never copies a value between them, so each has
    ''' to be set on its own.
    ''' </summary>
    Public Property LieferantenNR() As String Implements obvetorIEdifactTools90._clsMain.LieferantenNR
        Get
            LieferantenNR = realObject.LieferantenNR
        End Get
        Set(ByVal value As String)
            realObject.LieferantenNR = value
        End Set
    End Property
    Public Property LieferantenNRADR() As String Implements obvetorIEdifactTools90._clsMain.LieferantenNRADR
        Get
            LieferantenNRADR = realObject.LieferantenNRADR
        End Get
        Set(ByVal value As String)
            realObject.LieferantenNRADR = value
        End Set
    End Property
    Public Property Belegkennzeichen() As String Implements obvetorIEdifactTools90._clsMain.Belegkennzeichen
        Get
            ' Belegkennzeichen is separate from sBelegkennzeichenAuftrag,
            ' sBelegkennzeichenLieferschein and their SQL variants below. Setting one leaves the
            ' others as they were.
            Belegkennzeichen = realObject.Belegkennzeichen
        End Get
        Set(ByVal value As String)
            realObject.Belegkennzeichen = value
        End Set
    End Property
    Public Property DateiPfad() As String Implements obvetorIEdifactTools90._clsMain.DateiPfad
        Get
            ' The path and the file name below are two separate strings. The wrapper does not join
            ' them, add a separator or check that either exists.
            DateiPfad = realObject.DateiPfad
        End Get
        Set(ByVal value As String)
            realObject.DateiPfad = value
        End Set
    End Property
    Public Property Dateiname() As String Implements obvetorIEdifactTools90._clsMain.Dateiname
        Get
            Dateiname = realObject.Dateiname
        End Get
        Set(ByVal value As String)
            realObject.Dateiname = value
        End Set
    End Property
    Public Property Protokollkopf1() As String Implements obvetorIEdifactTools90._clsMain.Protokollkopf1
        Get
            Protokollkopf1 = realObject.Protokollkopf1
        End Get
        Set(ByVal value As String)
            realObject.Protokollkopf1 = value
        End Set
    End Property
    Public Property ReliZKD() As String Implements obvetorIEdifactTools90._clsMain.ReliZKD
        Get
            ' ReliZKD is a string member and is separate from the oZKD object property above.
            ' Setting one leaves the other unchanged in this wrapper.
            ReliZKD = realObject.ReliZKD
        End Get
        Set(ByVal value As String)
            realObject.ReliZKD = value
        End Set
    End Property
    Public Property RechnungsempfaengerKTO() As String Implements obvetorIEdifactTools90._clsMain.RechnungsempfaengerKTO
        Get
            RechnungsempfaengerKTO = realObject.RechnungsempfaengerKTO
        End Get
        Set(ByVal value As String)
            realObject.RechnungsempfaengerKTO = value
        End Set
    End Property
    Public Property KTO_FW() As String Implements obvetorIEdifactTools90._clsMain.KTO_FW
        Get
            ' KTO_FW is a plain string. AdresseFW below takes only a Short selector and receives
            ' nothing from this property through the wrapper.
            KTO_FW = realObject.KTO_FW
        End Get
        Set(ByVal value As String)
            realObject.KTO_FW = value
        End Set
    End Property
    Public Property NameRest1() As String Implements obvetorIEdifactTools90._clsMain.NameRest1
        Get
            NameRest1 = realObject.NameRest1
        End Get
        Set(ByVal value As String)
            realObject.NameRest1 = value
        End Set
    End Property
    Public Property LiefListGesamtPaletten() As Double Implements obvetorIEdifactTools90._clsMain.LiefListGesamtPaletten
        Get
            ' The delivery-list totals here are Doubles, while GesamtAnzahlPalettenListe and
            ' GesamtAnzahlPalettenLieferschein below are Integers. The wrapper keeps them apart
            ' and converts none into another.
            LiefListGesamtPaletten = realObject.LiefListGesamtPaletten
        End Get
        Set(ByVal value As Double)
            realObject.LiefListGesamtPaletten = value
        End Set
    End Property
    Public Property LiefListGesamtmenge() As Double Implements obvetorIEdifactTools90._clsMain.LiefListGesamtmenge
        Get
            LiefListGesamtmenge = realObject.LiefListGesamtmenge
        End Get
        Set(ByVal value As Double)
            realObject.LiefListGesamtmenge = value
        End Set
    End Property
    Public Property LiefAnzPositionen() As Short Implements obvetorIEdifactTools90._clsMain.LiefAnzPositionen
        Get
            ' The position and text-position counts are Shorts, so each is limited to 32767 at the
            ' COM boundary. The wrapper only stores them and does not count positions itself.
            LiefAnzPositionen = realObject.LiefAnzPositionen
        End Get
        Set(ByVal value As Short)
            realObject.LiefAnzPositionen = value
        End Set
    End Property
    Public Property LiefAnzTextPositionen() As Short Implements obvetorIEdifactTools90._clsMain.LiefAnzTextPositionen
        Get
            LiefAnzTextPositionen = realObject.LiefAnzTextPositionen
        End Get
        Set(ByVal value As Short)
            realObject.LiefAnzTextPositionen = value
        End Set
    End Property
    Public Property LangtextRest1() As String Implements obvetorIEdifactTools90._clsMain.LangtextRest1
        Get
            ' LangtextRest1 to LangtextRest4 are independent members. The wrapper neither splits
            ' text across them nor limits their length.
            LangtextRest1 = realObject.LangtextRest1
        End Get
        Set(ByVal value As String)
            realObject.LangtextRest1 = value
        End Set
    End Property
    Public Property LangtextRest2() As String Implements obvetorIEdifactTools90._clsMain.LangtextRest2
        Get
            LangtextRest2 = realObject.LangtextRest2
        End Get
        Set(ByVal value As String)
            realObject.LangtextRest2 = value
        End Set
    End Property
    Public Property LangtextRest3() As String Implements obvetorIEdifactTools90._clsMain.LangtextRest3
        Get
            LangtextRest3 = realObject.LangtextRest3
        End Get
        Set(ByVal value As String)
            realObject.LangtextRest3 = value
        End Set
    End Property
    Public Property LangtextRest4() As String Implements obvetorIEdifactTools90._clsMain.LangtextRest4
        Get
            LangtextRest4 = realObject.LangtextRest4
        End Get
        Set(ByVal value As String)
            realObject.LangtextRest4 = value
        End Set
    End Property
    Public Property PartnerName() As String Implements obvetorIEdifactTools90._clsMain.PartnerName
        Get
            PartnerName = realObject.PartnerName
        End Get
        Set(ByVal value As String)
            realObject.PartnerName = value
        End Set
    End Property
    Public Property ProtokollName1() As String Implements obvetorIEdifactTools90._clsMain.ProtokollName1
        Get
            ProtokollName1 = realObject.ProtokollName1
        End Get
        Set(ByVal value As String)
            realObject.ProtokollName1 = value
        End Set
    End Property
    Public Property WKZRgListe() As String Implements obvetorIEdifactTools90._clsMain.WKZRgListe
        Get
            ' WKZRgListe stores a currency code as a string. dUmrechnungCalcEW and
            ' dUmrechnungCalcFW take their currency codes as arguments, and the wrapper does not
            ' read this property for them.
            WKZRgListe = realObject.WKZRgListe
        End Get
        Set(ByVal value As String)
            realObject.WKZRgListe = value
        End Set
    End Property
    Public Property Belegezaehler() As Short Implements obvetorIEdifactTools90._clsMain.Belegezaehler
        Get
            ' The wrapper only reads and writes the document counter and never increments it. Any
            ' counting must happen on the COM side or in the managed object.
            Belegezaehler = realObject.Belegezaehler
        End Get
        Set(ByVal value As Short)
            realObject.Belegezaehler = value
        End Set
    End Property
    Public Property nRabattstufe As Short Implements obvetorIEdifactTools90._clsMain.nRabattstufe
        Get
            ' Here the prefix letter of the COM name is dropped on the managed side, so
            ' nRabattstufe goes to Rabattstufe. The same holds for sSatzartergaenzung,
            ' sAdressgruppe, lPalIDGlobal, sKundennummer1, iKonditionenStufe and iRabatt below.
            Return realObject.Rabattstufe
        End Get
        Set(value As Short)
            realObject.Rabattstufe = value
        End Set
    End Property
    Public Property sSatzartergaenzung() As String Implements obvetorIEdifactTools90._clsMain.sSatzartergaenzung
        Get
            sSatzartergaenzung = realObject.Satzartergaenzung
        End Get
        Set(ByVal value As String)
            realObject.Satzartergaenzung = value
        End Set
    End Property
    Public Property ILNReliEmpfaenger() As String Implements obvetorIEdifactTools90._clsMain.ILNReliEmpfaenger
        Get
            ' ILNReliEmpfaenger is a separate member from ILNRgEmpfaenger above. The wrapper
            ' stores each under its own name and does not keep them equal.
            ILNReliEmpfaenger = realObject.ILNReliEmpfaenger
        End Get
        Set(ByVal value As String)
            realObject.ILNReliEmpfaenger = value
        End Set
    End Property
    Public Property sAdressgruppe() As String Implements obvetorIEdifactTools90._clsMain.sAdressgruppe
        Get
            sAdressgruppe = realObject.Adressgruppe
        End Get
        Set(ByVal value As String)
            realObject.Adressgruppe = value
        End Set
    End Property
    Public Property RGRabattSatz() As Double Implements obvetorIEdifactTools90._clsMain.RGRabattSatz
        Get
            ' RGRabattSatz is a single, non-indexed Double and is separate from the indexed
            ' RGRabattBetrag and RGRabattBasis above. Writing it does not touch any element of
            ' those arrays.
            RGRabattSatz = realObject.RGRabattSatz
        End Get
        Set(ByVal value As Double)
            realObject.RGRabattSatz = value
        End Set
    End Property
    Public Property RGRabatttext() As String Implements obvetorIEdifactTools90._clsMain.RGRabatttext
        Get
            RGRabatttext = realObject.RGRabatttext
        End Get
        Set(ByVal value As String)
            realObject.RGRabatttext = value
        End Set
    End Property
    Public Property USER_FeldnameInTabelle() As String Implements obvetorIEdifactTools90._clsMain.USER_FeldnameInTabelle
        Get
            ' The field name stored here is separate from the FeldnameInTabelle argument that the
            ' Wert methods take. On the wrapper side, those methods use their own argument, not
            ' this property.
            USER_FeldnameInTabelle = realObject.USER_FeldnameInTabelle
        End Get
        Set(ByVal value As String)
            realObject.USER_FeldnameInTabelle = value
        End Set
    End Property
    Public Property AnzahlPalettenfuerArtikel() As Integer Implements obvetorIEdifactTools90._clsMain.AnzahlPalettenfuerArtikel
        Get
            AnzahlPalettenfuerArtikel = realObject.AnzahlPalettenfuerArtikel
        End Get
        Set(ByVal value As Integer)
            realObject.AnzahlPalettenfuerArtikel = value
        End Set
    End Property
    Public Property GesamtAnzahlPalettenListe() As Integer Implements obvetorIEdifactTools90._clsMain.GesamtAnzahlPalettenListe
        Get
            GesamtAnzahlPalettenListe = realObject.GesamtAnzahlPalettenListe
        End Get
        Set(ByVal value As Integer)
            realObject.GesamtAnzahlPalettenListe = value
        End Set
    End Property
    Public Property GesamtAnzahlPalettenLieferschein() As Integer Implements obvetorIEdifactTools90._clsMain.GesamtAnzahlPalettenLieferschein
        Get
            GesamtAnzahlPalettenLieferschein = realObject.GesamtAnzahlPalettenLieferschein
        End Get
        Set(ByVal value As Integer)
            realObject.GesamtAnzahlPalettenLieferschein = value
        End Set
    End Property
    Public Property PositionsnummerTeilcharge() As Integer Implements obvetorIEdifactTools90._clsMain.PositionsnummerTeilcharge
        Get
            PositionsnummerTeilcharge = realObject.PositionsnummerTeilcharge
        End Get
        Set(ByVal value As Integer)
            realObject.PositionsnummerTeilcharge = value
        End Set
    End Property
    Public Property lPalIDGlobal() As Integer Implements obvetorIEdifactTools90._clsMain.lPalIDGlobal
        Get
            ' The pallet ID stored here is not what sWertPalette and dWertPalette read on the
            ' wrapper side. Each of them receives its own lPalID argument.
            lPalIDGlobal = realObject.PalIDGlobal
        End Get
        Set(ByVal value As Integer)
            realObject.PalIDGlobal = value
        End Set
    End Property
    Public Property sMerkenArtikelnummerFuerDLL() As String Implements obvetorIEdifactTools90._clsMain.sMerkenArtikelnummerFuerDLL
        Get
            sMerkenArtikelnummerFuerDLL = realObject.MerkenArtikelnummerFuerDLL
        End Get
        Set(ByVal value As String)
            realObject.MerkenArtikelnummerFuerDLL = value
        End Set
    End Property
    Public Property sKundennummer1() As String Implements obvetorIEdifactTools90._clsMain.sKundennummer1
        Get
            sKundennummer1 = realObject.Kundennummer1
        End Get
        Set(ByVal value As String)
            realObject.Kundennummer1 = value
        End Set
    End Property
    Public Property sEntgeltMinderungUstStammdaten() As String Implements obvetorIEdifactTools90._clsMain.sEntgeltMinderungUstStammdaten
        Get
            ' The seven EntgeltMinderung strings from here to sEntgeltMinderungUst5 map one to one
            ' onto managed members without the s prefix. The wrapper neither orders nor validates
            ' them, so each can be set on its own and in any order.
            sEntgeltMinderungUstStammdaten = realObject.EntgeltMinderungUstStammdaten
        End Get
        Set(ByVal value As String)
            realObject.EntgeltMinderungUstStammdaten = value
        End Set
    End Property
    Public Property sEntgeltMinderungUst() As String Implements obvetorIEdifactTools90._clsMain.sEntgeltMinderungUst
        Get
            sEntgeltMinderungUst = realObject.EntgeltMinderungUst
        End Get
        Set(ByVal value As String)
            realObject.EntgeltMinderungUst = value
        End Set
    End Property
    Public Property sEntgeltMinderungUst1() As String Implements obvetorIEdifactTools90._clsMain.sEntgeltMinderungUst1
        Get
            sEntgeltMinderungUst1 = realObject.EntgeltMinderungUst1
        End Get
        Set(ByVal value As String)
            realObject.EntgeltMinderungUst1 = value
        End Set
    End Property
    Public Property sEntgeltMinderungUst2() As String Implements obvetorIEdifactTools90._clsMain.sEntgeltMinderungUst2
        Get
            sEntgeltMinderungUst2 = realObject.EntgeltMinderungUst2
        End Get
        Set(ByVal value As String)
            realObject.EntgeltMinderungUst2 = value
        End Set
    End Property
    Public Property sEntgeltMinderungUst3() As String Implements obvetorIEdifactTools90._clsMain.sEntgeltMinderungUst3
        Get
            sEntgeltMinderungUst3 = realObject.EntgeltMinderungUst3
        End Get
        Set(ByVal value As String)
            realObject.EntgeltMinderungUst3 = value
        End Set
    End Property
    Public Property sEntgeltMinderungUst4() As String Implements obvetorIEdifactTools90._clsMain.sEntgeltMinderungUst4
        Get
            sEntgeltMinderungUst4 = realObject.EntgeltMinderungUst4
        End Get
        Set(ByVal value As String)
            realObject.EntgeltMinderungUst4 = value
        End Set
    End Property
    Public Property sEntgeltMinderungUst5() As String Implements obvetorIEdifactTools90._clsMain.sEntgeltMinderungUst5
        Get
            sEntgeltMinderungUst5 = realObject.EntgeltMinderungUst5
        End Get
        Set(ByVal value As String)
            realObject.EntgeltMinderungUst5 = value
        End Set
    End Property
    Public Property sarb() As String Implements obvetorIEdifactTools90._clsMain.sarb
        Get
            ' sarb forwards to SarbValue, a managed name that differs from the COM name by more
            ' than the prefix letter.
            sarb = realObject.SarbValue
        End Get
        Set(ByVal value As String)
            realObject.SarbValue = value
        End Set
    End Property
    Public Property nTestkennzeichen As Short Implements obvetorIEdifactTools90._clsMain.nTestkennzeichen
        Get
            ' The test flag is a Short, while bTestreportSchreiben below is a Boolean. The wrapper
            ' does not derive either one from the other.
            Return realObject.Testkennzeichen
        End Get
        Set(value As Short)
            realObject.Testkennzeichen = value
        End Set
    End Property
    Public Property sBelegkennzeichenAuftrag() As String Implements obvetorIEdifactTools90._clsMain.sBelegkennzeichenAuftrag
        Get
            sBelegkennzeichenAuftrag = realObject.BelegkennzeichenAuftrag
        End Get
        Set(ByVal value As String)
            realObject.BelegkennzeichenAuftrag = value
        End Set
    End Property
    Public Property sBelegkennzeichenAuftragSQL() As String Implements obvetorIEdifactTools90._clsMain.sBelegkennzeichenAuftragSQL
        Get
            ' The SQL variant is a separate string member from sBelegkennzeichenAuftrag, and the
            ' wrapper does not build one from the other. A caller that changes the plain value
            ' must set the SQL value as well if the two are meant to agree.
            sBelegkennzeichenAuftragSQL = realObject.BelegkennzeichenAuftragSQL
        End Get
        Set(ByVal value As String)
            realObject.BelegkennzeichenAuftragSQL = value
        End Set
    End Property
    Public Property LiefNR100() As String Implements obvetorIEdifactTools90._clsMain.LiefNR100
        Get
            LiefNR100 = realObject.LiefNR100
        End Get
        Set(ByVal value As String)
            realObject.LiefNR100 = value
        End Set
    End Property
    Public Property bKonditionenExistMerken() As Boolean Implements obvetorIEdifactTools90._clsMain.bKonditionenExistMerken
        Get
            bKonditionenExistMerken = realObject.KonditionenExistMerken
        End Get
        Set(ByVal value As Boolean)
            realObject.KonditionenExistMerken = value
        End Set
    End Property
    Public Property iKonditionenStufe() As Short Implements obvetorIEdifactTools90._clsMain.iKonditionenStufe
        Get
            iKonditionenStufe = realObject.KonditionenStufe
        End Get
        Set(ByVal value As Short)
            realObject.KonditionenStufe = value
        End Set
    End Property
    Public Property nAnzahlArtikelpositionen As Short Implements obvetorIEdifactTools90._clsMain.nAnzahlArtikelpositionen
        Get
            ' nAnzahlArtikelpositionen maps to AnzahlArtikelpositionen and is separate from
            ' LiefAnzPositionen above. Both are Shorts, and neither is updated when the other
            ' changes.
            Return realObject.AnzahlArtikelpositionen
        End Get
        Set(value As Short)
            realObject.AnzahlArtikelpositionen = value
        End Set
    End Property
    ''' <summary>
    ''' The type is Decimal on both the COM and managed sides. No Double step and no CDec is
    ''' involved, so the wrapper keeps full Decimal precision for these condition amounts.
    ''' </summary>
    Public Property cSummeKonditionenJePosition() As Decimal Implements obvetorIEdifactTools90._clsMain.cSummeKonditionenJePosition
        Get
            cSummeKonditionenJePosition = realObject.SummeKonditionenJePosition
        End Get
        Set(ByVal value As Decimal)
            realObject.SummeKonditionenJePosition = value
        End Set
    End Property
    Public Property cSummeKonditionenJeBeleg() As Decimal Implements obvetorIEdifactTools90._clsMain.cSummeKonditionenJeBeleg
        Get
            cSummeKonditionenJeBeleg = realObject.SummeKonditionenJeBeleg
        End Get
        Set(ByVal value As Decimal)
            realObject.SummeKonditionenJeBeleg = value
        End Set
    End Property
    Public Property KondBasis() As Decimal Implements obvetorIEdifactTools90._clsMain.KondBasis
        Get
            KondBasis = realObject.KondBasis
        End Get
        Set(ByVal value As Decimal)
            realObject.KondBasis = value
        End Set
    End Property
    Public Property KondBetrag() As Decimal Implements obvetorIEdifactTools90._clsMain.KondBetrag
        Get
            KondBetrag = realObject.KondBetrag
        End Get
        Set(ByVal value As Decimal)
            realObject.KondBetrag = value
        End Set
    End Property
    Public Property KonditionSatz() As Decimal Implements obvetorIEdifactTools90._clsMain.KonditionSatz
        Get
            KonditionSatz = realObject.KonditionSatz
        End Get
        Set(ByVal value As Decimal)
            realObject.KonditionSatz = value
        End Set
    End Property
    Public Property KondEbene() As Integer Implements obvetorIEdifactTools90._clsMain.KondEbene
        Get
            ' KondEbene is a 32-bit Integer, unlike the Short KonditionenStufe and Rabatt members.
            ' The wrapper passes any Integer through without a range check.
            KondEbene = realObject.KondEbene
        End Get
        Set(ByVal value As Integer)
            realObject.KondEbene = value
        End Set
    End Property
    Public Property KonditionGruppe() As String Implements obvetorIEdifactTools90._clsMain.KonditionGruppe
        Get
            KonditionGruppe = realObject.KonditionGruppe
        End Get
        Set(ByVal value As String)
            realObject.KonditionGruppe = value
        End Set
    End Property
    Public Property KondBezeichnungListe() As String Implements obvetorIEdifactTools90._clsMain.KondBezeichnungListe
        Get
            KondBezeichnungListe = realObject.KondBezeichnungListe
        End Get
        Set(ByVal value As String)
            realObject.KondBezeichnungListe = value
        End Set
    End Property
    Public Property KondBezeichnungGruppe() As String Implements obvetorIEdifactTools90._clsMain.KondBezeichnungGruppe
        Get
            KondBezeichnungGruppe = realObject.KondBezeichnungGruppe
        End Get
        Set(ByVal value As String)
            realObject.KondBezeichnungGruppe = value
        End Set
    End Property
    Public Property iRabatt() As Short Implements obvetorIEdifactTools90._clsMain.iRabatt
        Get
            iRabatt = realObject.Rabatt
        End Get
        Set(ByVal value As Short)
            realObject.Rabatt = value
        End Set
    End Property
    Public Property Steuersatzcur() As Decimal Implements obvetorIEdifactTools90._clsMain.Steuersatzcur
        Get
            ' Steuersatzcur is a separate member from cSteuersatzcurVK and cSteuersatzcurENDV in
            ' the PR group further down. The wrapper keeps the three tax-rate values apart.
            Steuersatzcur = realObject.Steuersatzcur
        End Get
        Set(ByVal value As Decimal)
            realObject.Steuersatzcur = value
        End Set
    End Property
    Public Property bTestreportSchreiben() As Boolean Implements obvetorIEdifactTools90._clsMain.bTestreportSchreiben
        Get
            ' This Boolean is stored as given. Whether a test report is written is left to managed
            ' code that reads the member, since no method in this wrapper checks it.
            bTestreportSchreiben = realObject.TestreportSchreiben
        End Get
        Set(ByVal value As Boolean)
            realObject.TestreportSchreiben = value
        End Set
    End Property
    Public Property EDIFehlerIndex() As Short Implements obvetorIEdifactTools90._clsMain.EDIFehlerIndex
        Get
            ' EDIFehlerIndex is a Short, like the index of EDIFehlerVektor, so any value it holds
            ' has the right type to index that array. Whether the value is in range is not checked
            ' here.
            EDIFehlerIndex = realObject.EDIFehlerIndex
        End Get
        Set(ByVal value As Short)
            realObject.EDIFehlerIndex = value
        End Set
    End Property
    Public Property sCrossdocking() As String Implements obvetorIEdifactTools90._clsMain.sCrossdocking
        Get
            sCrossdocking = realObject.Crossdocking
        End Get
        Set(ByVal value As String)
            realObject.Crossdocking = value
        End Set
    End Property
    Public Property ddBestellmenge() As Double Implements obvetorIEdifactTools90._clsMain.ddBestellmenge
        Get
            ' ddBestellmenge keeps the same name on both sides and is assigned as a Double with no
            ' explicit conversion step.
            ddBestellmenge = realObject.ddBestellmenge
        End Get
        Set(ByVal value As Double)
            realObject.ddBestellmenge = value
        End Set
    End Property
    Public Property sKennzeichenTeillieferung() As String Implements obvetorIEdifactTools90._clsMain.sKennzeichenTeillieferung
        Get
            sKennzeichenTeillieferung = realObject.KennzeichenTeillieferung
        End Get
        Set(ByVal value As String)
            realObject.KennzeichenTeillieferung = value
        End Set
    End Property
    Public Property sReferenzBelegnummer() As String Implements obvetorIEdifactTools90._clsMain.sReferenzBelegnummer
        Get
            ' sReferenzBelegnummer and sReferenzNummerAuftrag below are two separate reference
            ' strings. The wrapper does not copy or compare them.
            sReferenzBelegnummer = realObject.ReferenzBelegnummer
        End Get
        Set(ByVal value As String)
            realObject.ReferenzBelegnummer = value
        End Set
    End Property
    Public Property sBelegkennzeichenLieferschein() As String Implements obvetorIEdifactTools90._clsMain.sBelegkennzeichenLieferschein
        Get
            sBelegkennzeichenLieferschein = realObject.BelegkennzeichenLieferschein
        End Get
        Set(ByVal value As String)
            realObject.BelegkennzeichenLieferschein = value
        End Set
    End Property
    Public Property sBelegkennzeichenLieferscheinSQL() As String Implements obvetorIEdifactTools90._clsMain.sBelegkennzeichenLieferscheinSQL
        Get
            ' As with the order flags, the delivery-note SQL variant is its own member and is not
            ' built from sBelegkennzeichenLieferschein by the wrapper.
            sBelegkennzeichenLieferscheinSQL = realObject.BelegkennzeichenLieferscheinSQL
        End Get
        Set(ByVal value As String)
            realObject.BelegkennzeichenLieferscheinSQL = value
        End Set
    End Property
    Public Property sReferenzNummerAuftrag() As String Implements obvetorIEdifactTools90._clsMain.sReferenzNummerAuftrag
        Get
            sReferenzNummerAuftrag = realObject.ReferenzNummerAuftrag
        End Get
        Set(ByVal value As String)
            realObject.ReferenzNummerAuftrag = value
        End Set
    End Property
    Public Property mUSERGewichte() As Boolean Implements obvetorIEdifactTools90._clsMain.mUSERGewichte
        Get
            mUSERGewichte = realObject.mUSERGewichte
        End Get
        Set(ByVal value As Boolean)
            realObject.mUSERGewichte = value
        End Set
    End Property
    Public Property MitarbeiterEmail() As String Implements obvetorIEdifactTools90._clsMain.MitarbeiterEmail
        Get
            ' The four staff contact strings from here to MitarbeiterName are plain pass-throughs.
            ' The wrapper does not format phone or fax numbers and does not check the e-mail text.
            MitarbeiterEmail = realObject.MitarbeiterEmail
        End Get
        Set(ByVal value As String)
            realObject.MitarbeiterEmail = value
        End Set
    End Property
    Public Property MitarbeiterFax() As String Implements obvetorIEdifactTools90._clsMain.MitarbeiterFax
        Get
            MitarbeiterFax = realObject.MitarbeiterFax
        End Get
        Set(ByVal value As String)
            realObject.MitarbeiterFax = value
        End Set
    End Property
    Public Property MitarbeiterTel() As String Implements obvetorIEdifactTools90._clsMain.MitarbeiterTel
        Get
            MitarbeiterTel = realObject.MitarbeiterTel
        End Get
        Set(ByVal value As String)
            realObject.MitarbeiterTel = value
        End Set
    End Property
    Public Property MitarbeiterName() As String Implements obvetorIEdifactTools90._clsMain.MitarbeiterName
        Get
            MitarbeiterName = realObject.MitarbeiterName
        End Get
        Set(ByVal value As String)
            realObject.MitarbeiterName = value
        End Set
    End Property
    Public Property Wert1Integer() As Short Implements obvetorIEdifactTools90._clsMain.Wert1Integer
        Get
            ' The numbered Wert slots map to underscored managed members: three Shorts, ten
            ' Strings and three Doubles further down. The wrapper gives them no meaning of its own
            ' and returns exactly what was last stored.
            Wert1Integer = realObject._Wert1Integer
        End Get
        Set(ByVal value As Short)
            realObject._Wert1Integer = value
        End Set
    End Property
    Public Property Wert2Integer() As Short Implements obvetorIEdifactTools90._clsMain.Wert2Integer
        Get
            Wert2Integer = realObject._Wert2Integer
        End Get
        Set(ByVal value As Short)
            realObject._Wert2Integer = value
        End Set
    End Property
    Public Property Wert3Integer() As Short Implements obvetorIEdifactTools90._clsMain.Wert3Integer
        Get
            Wert3Integer = realObject._Wert3Integer
        End Get
        Set(ByVal value As Short)
            realObject._Wert3Integer = value
        End Set
    End Property
    Public Property Wert1String() As String Implements obvetorIEdifactTools90._clsMain.Wert1String
        Get
            Wert1String = realObject._Wert1String
        End Get
        Set(ByVal value As String)
            realObject._Wert1String = value
        End Set
    End Property
    Public Property Wert2String() As String Implements obvetorIEdifactTools90._clsMain.Wert2String
        Get
            Wert2String = realObject._Wert2String
        End Get
        Set(ByVal value As String)
            realObject._Wert2String = value
        End Set
    End Property
    Public Property Wert3String() As String Implements obvetorIEdifactTools90._clsMain.Wert3String
        Get
            Wert3String = realObject._Wert3String
        End Get
        Set(ByVal value As String)
            realObject._Wert3String = value
        End Set
    End Property
    Public Property Wert4String() As String Implements obvetorIEdifactTools90._clsMain.Wert4String
        Get
            Wert4String = realObject._Wert4String
        End Get
        Set(ByVal value As String)
            realObject._Wert4String = value
        End Set
    End Property
    Public Property Wert5String() As String Implements obvetorIEdifactTools90._clsMain.Wert5String
        Get
            Wert5String = realObject._Wert5String
        End Get
        Set(ByVal value As String)
            realObject._Wert5String = value
        End Set
    End Property
    Public Property Wert6String() As String Implements obvetorIEdifactTools90._clsMain.Wert6String
        Get
            Wert6String = realObject._Wert6String
        End Get
        Set(ByVal value As String)
            realObject._Wert6String = value
        End Set
    End Property
    Public Property Wert7String() As String Implements obvetorIEdifactTools90._clsMain.Wert7String
        Get
            Wert7String = realObject._Wert7String
        End Get
        Set(ByVal value As String)
            realObject._Wert7String = value
        End Set
    End Property
    Public Property Wert8String() As String Implements obvetorIEdifactTools90._clsMain.Wert8String
        Get
            Wert8String = realObject._Wert8String
        End Get
        Set(ByVal value As String)
            realObject._Wert8String = value
        End Set
    End Property
    Public Property Wert9String() As String Implements obvetorIEdifactTools90._clsMain.Wert9String
        Get
            Wert9String = realObject._Wert9String
        End Get
        Set(ByVal value As String)
            realObject._Wert9String = value
        End Set
    End Property
    Public Property Wert10String() As String Implements obvetorIEdifactTools90._clsMain.Wert10String
        Get
            Wert10String = realObject._Wert10String
        End Get
        Set(ByVal value As String)
            realObject._Wert10String = value
        End Set
    End Property
    Public Property Wert1Decimal() As Double Implements obvetorIEdifactTools90._clsMain.Wert1Decimal
        Get
            ' Despite the Decimal in the name, the COM type here is Double, and the setter below
            ' has no explicit CDec, unlike the indexed amount setters near the top.
            Wert1Decimal = realObject._Wert1Decimal
        End Get
        Set(ByVal value As Double)
            realObject._Wert1Decimal = value
        End Set
    End Property
    Public Property Wert2Decimal() As Double Implements obvetorIEdifactTools90._clsMain.Wert2Decimal
        Get
            Wert2Decimal = realObject._Wert2Decimal
        End Get
        Set(ByVal value As Double)
            realObject._Wert2Decimal = value
        End Set
    End Property
    Public Property Wert3Decimal() As Double Implements obvetorIEdifactTools90._clsMain.Wert3Decimal
        Get
            Wert3Decimal = realObject._Wert3Decimal
        End Get
        Set(ByVal value As Double)
            realObject._Wert3Decimal = value
        End Set
    End Property

    Public Function sWertPalette(ByRef lPalID As Integer, ByRef FeldnameInTabelle As String) As String Implements obvetorIEdifactTools90._clsMain.sWertPalette
        ' Each string argument goes through COMInteropHelper.HandleString before the managed call,
        ' so the managed method receives the variable after that step. lPalID is an Integer and is
        ' passed as received.
        COMInteropHelper.HandleString(FeldnameInTabelle)
        ' The managed result string is returned as it comes. Because both parameters are ByRef,
        ' the COM caller's variables hold whatever values they have after HandleString and the
        ' managed call.
        sWertPalette = realObject.sWertPalette(lPalID, FeldnameInTabelle)
    End Function
    Public Function dWertabaVKPalettenPos(ByRef sVersandeinheit As String, ByRef FeldnameInTabelle As String, ByRef pos As OLAbfIBeleg90.AbfBelegPosition) As Double Implements obvetorIEdifactTools90._clsMain.dWertabaVKPalettenPos
        ' Both strings are processed before the position is cast. If the cast then fails, any
        ' effect HandleString had on the caller's ByRef strings has already happened.
        COMInteropHelper.HandleString(sVersandeinheit)
        COMInteropHelper.HandleString(FeldnameInTabelle)
        ' The CType targets the concrete Sage wrapper class, not the OLAbfIBeleg90 interface. An
        ' object that only implements AbfBelegPosition, without being that wrapper class, throws
        ' InvalidCastException here. A Nothing position gets through the cast and then fails with
        ' NullReferenceException on GetRealObject, before the managed method runs. Every other
        ' cast-and-unwrap in this class behaves the same way.
        dWertabaVKPalettenPos = realObject.dWertabaVKPalettenPos(sVersandeinheit, FeldnameInTabelle, CType(pos, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBelegPosition).GetRealObject)
    End Function
    Public Function sWertabaVKPalettenPos(ByRef sVersandeinheit As String, ByRef FeldnameInTabelle As String, ByRef pos As OLAbfIBeleg90.AbfBelegPosition) As String Implements obvetorIEdifactTools90._clsMain.sWertabaVKPalettenPos
        COMInteropHelper.HandleString(sVersandeinheit)
        COMInteropHelper.HandleString(FeldnameInTabelle)
        ' This is the string variant of dWertabaVKPalettenPos above. It applies the same
        ' HandleString steps and the same position unwrap, so it has the same cast and Nothing
        ' rules.
        sWertabaVKPalettenPos = realObject.sWertabaVKPalettenPos(sVersandeinheit, FeldnameInTabelle, CType(pos, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBelegPosition).GetRealObject)
    End Function
    Public Function dWertPalette(ByRef lPalID As Integer, ByRef FeldnameInTabelle As String) As Double Implements obvetorIEdifactTools90._clsMain.dWertPalette
        COMInteropHelper.HandleString(FeldnameInTabelle)
        ' dWertPalette takes the same arguments as sWertPalette and handles them the same way. The
        ' two differ only in the result type returned to COM.
        dWertPalette = realObject.dWertPalette(lPalID, FeldnameInTabelle)
    End Function
    ''' <summary>
    ''' Only the two string arguments go through HandleString. version and Satzlaenge are Shorts and
    ''' are passed on unchanged.
    ''' </summary>
    Public Function AusgabeSatzEDI1(ByRef beleg As OLAbfIBeleg90.AbfBeleg, ByRef version As Short, ByRef Tabellenname As String, ByRef Satzlaenge As Short, ByRef EDIBelegart As String) As String Implements obvetorIEdifactTools90._clsMain.AusgabeSatzEDI1
        COMInteropHelper.HandleString(Tabellenname)
        COMInteropHelper.HandleString(EDIBelegart)
        ' The managed AusgabeSatzEDI1 takes the document as its last argument, while the managed
        ' AusgabeSatzEDI2 takes it first. Both COM signatures take it first, so keep the managed
        ' argument order per method when editing either call.
        AusgabeSatzEDI1 = realObject.AusgabeSatzEDI1(version, Tabellenname, Satzlaenge, EDIBelegart, CType(beleg, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg).GetRealObject)
    End Function
    Public Function AusgabeSatzEDI2(ByRef beleg As OLAbfIBeleg90.AbfBeleg, ByRef version As Short, ByRef Tabellenname As String, ByRef Satzlaenge As Short, ByRef EDIBelegart As String) As String Implements obvetorIEdifactTools90._clsMain.AusgabeSatzEDI2
        COMInteropHelper.HandleString(Tabellenname)
        COMInteropHelper.HandleString(EDIBelegart)
        ' The document goes first here, unlike the call in AusgabeSatzEDI1 above, because the two
        ' managed signatures differ.
        AusgabeSatzEDI2 = realObject.AusgabeSatzEDI2(CType(beleg, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg).GetRealObject, version, Tabellenname, Satzlaenge, EDIBelegart)
    End Function
    ''' <summary>
    ''' Only Uebersetzung goes through HandleString. ELBELORWertx is an Object and is handed on as
    ''' received, without unwrap. art and laenge are passed through unchanged. The document is
    ''' unwrapped in the same way as in the record methods.
    ''' </summary>
    Public Function KonvertierterWert(ByRef Uebersetzung As String, ByRef art As Short, ByRef ELBELORWertx As Object, ByRef beleg As OLAbfIBeleg90.AbfBeleg, ByRef laenge As Short) As Object Implements obvetorIEdifactTools90._clsMain.KonvertierterWert
        COMInteropHelper.HandleString(Uebersetzung)
        ' The Object result is returned without conversion, so its type at run time is whatever
        ' the managed KonvertierterWert returns.
        KonvertierterWert = realObject.KonvertierterWert(Uebersetzung, art, ELBELORWertx, CType(beleg, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg).GetRealObject, laenge)
    End Function
    Public Function eigeneAdresse(ByRef Param As Short) As String Implements obvetorIEdifactTools90._clsMain.eigeneAdresse
        ' Param is passed straight through, with no check and no mapping. What each selector
        ' number means is decided by the managed eigeneAdresse alone.
        eigeneAdresse = realObject.eigeneAdresse(Param)
    End Function
    Public Function AdresseAusKto(ByRef ktox As String, ByRef Param As Short) As String Implements obvetorIEdifactTools90._clsMain.AdresseAusKto
        COMInteropHelper.HandleString(ktox)
        ' The COM name AdresseAusKto maps to the managed AdresseAusKonto. The account string is
        ' processed first, and the Short selector passes through unchanged.
        AdresseAusKto = realObject.AdresseAusKonto(ktox, Param)
    End Function
    Public Function AdresseAusNummer(ByRef adresse As Integer, ByRef Param As Short) As String Implements obvetorIEdifactTools90._clsMain.AdresseAusNummer
        ' Both arguments are numbers, so no HandleString step is needed. The address number and
        ' the selector reach the managed method as received.
        AdresseAusNummer = realObject.AdresseAusNummer(adresse, Param)
    End Function
    Public Function AdresseFW(ByRef Param As Short) As String Implements obvetorIEdifactTools90._clsMain.AdresseFW
        ' AdresseFW takes only the selector, so the foreign-currency account it works with is not
        ' passed by the wrapper and must come from the managed object's own state.
        AdresseFW = realObject.AdresseFW(Param)
    End Function
    Public Function Referenz_Adresse(ByRef Kto_nr As String) As String Implements obvetorIEdifactTools90._clsMain.Referenz_Adresse
        ' Each of the four account lookups from here to Anschrift2 runs the account number through
        ' HandleString and returns the managed string unchanged. They differ only in which managed
        ' method they call.
        COMInteropHelper.HandleString(Kto_nr)
        Referenz_Adresse = realObject.Referenz_Adresse(Kto_nr)
    End Function
    Public Function Referenz_Kontokorrent(ByRef Kto_nr As String) As String Implements obvetorIEdifactTools90._clsMain.Referenz_Kontokorrent
        COMInteropHelper.HandleString(Kto_nr)
        Referenz_Kontokorrent = realObject.Referenz_Kontokorrent(Kto_nr)
    End Function
    Public Function Anschrift1(ByRef Kto_nr As String) As String Implements obvetorIEdifactTools90._clsMain.Anschrift1
        COMInteropHelper.HandleString(Kto_nr)
        Anschrift1 = realObject.Anschrift1(Kto_nr)
    End Function
    Public Function Anschrift2(ByRef Kto_nr As String) As String Implements obvetorIEdifactTools90._clsMain.Anschrift2
        COMInteropHelper.HandleString(Kto_nr)
        Anschrift2 = realObject.Anschrift2(Kto_nr)
    End Function
    Public Function AnschriftNeu(ByRef Kto_nr As String, ByRef Protokollart As String) As String Implements obvetorIEdifactTools90._clsMain.AnschriftNeu
        ' Both the account number and Protokollart go through HandleString. The same pair of steps
        ' precedes KundenNr1, Kundennr2 and ILNKunde below.
        COMInteropHelper.HandleString(Kto_nr)
        COMInteropHelper.HandleString(Protokollart)
        AnschriftNeu = realObject.AnschriftNeu(Kto_nr, Protokollart)
    End Function
    Public Function KundenNr1(ByRef Kto_nr As String, ByRef Protokollart As String) As String Implements obvetorIEdifactTools90._clsMain.KundenNr1
        COMInteropHelper.HandleString(Kto_nr)
        COMInteropHelper.HandleString(Protokollart)
        KundenNr1 = realObject.KundenNummer1_1(Kto_nr, Protokollart)
    End Function
    Public Function Kundennr2(ByRef Kto_nr As String, ByRef Protokollart As String) As String Implements obvetorIEdifactTools90._clsMain.Kundennr2
        COMInteropHelper.HandleString(Kto_nr)
        COMInteropHelper.HandleString(Protokollart)
        ' Kundennr2 keeps its name on both sides, unlike KundenNr1 just above, which maps to
        ' KundenNummer1_1.
        Kundennr2 = realObject.Kundennr2(Kto_nr, Protokollart)
    End Function
    Public Function ILNKunde(ByRef Kto_nr As String, ByRef Protokollart As String) As String Implements obvetorIEdifactTools90._clsMain.ILNKunde
        COMInteropHelper.HandleString(Kto_nr)
        COMInteropHelper.HandleString(Protokollart)
        ILNKunde = realObject.ILNKunde(Kto_nr, Protokollart)
    End Function
    Public Function Vorgangsnummer(ByRef Belegnummer As Integer) As Integer Implements obvetorIEdifactTools90._clsMain.Vorgangsnummer
        ' Vorgangsnummer takes and returns 32-bit Integers, and no string step is needed, so the
        ' document number passes through unchanged.
        Vorgangsnummer = realObject.Vorgangsnummer(Belegnummer)
    End Function
    Public Function FKTILN(ByRef ILN As String) As String Implements obvetorIEdifactTools90._clsMain.FKTILN
        COMInteropHelper.HandleString(ILN)
        ' The ILN string is processed first, and the managed FKTILN result string comes back
        ' unchanged.
        FKTILN = realObject.FKTILN(ILN)
    End Function
    Public Function dUmrechnungCalcEW(ByRef wkz As String, ByRef dBetrag As Decimal, ByRef datum As Date, ByRef crate As Decimal) As Decimal Implements obvetorIEdifactTools90._clsMain.dUmrechnungCalcEW
        ' Only the currency code goes through HandleString. dBetrag and datum are value types and
        ' go to the managed method as received.
        COMInteropHelper.HandleString(wkz)
        dUmrechnungCalcEW = realObject.dUmrechnungCalcEW(wkz, dBetrag, datum)
    End Function
    Public Function dUmrechnungCalcFW(ByRef wkzfw As String, ByRef saktWKz As String, ByRef dBetrag As Decimal, ByRef datum As Date, ByRef crate As Decimal) As Decimal Implements obvetorIEdifactTools90._clsMain.dUmrechnungCalcFW
        COMInteropHelper.HandleString(wkzfw)
        COMInteropHelper.HandleString(saktWKz)
        ' Unlike the EW conversion above, this call passes crate on to the managed method. Both
        ' currency codes go through HandleString, and dBetrag, datum and crate are passed through
        ' unchanged.
        dUmrechnungCalcFW = realObject.dUmrechnungCalcFW(wkzfw, saktWKz, dBetrag, datum, crate)
    End Function
    Public Function USER_FeldnameInTabelleErmitteln(ByRef BezeichnungProgramm As String) As String Implements obvetorIEdifactTools90._clsMain.USER_FeldnameInTabelleErmitteln
        COMInteropHelper.HandleString(BezeichnungProgramm)
        USER_FeldnameInTabelleErmitteln = Nothing
    End Function
    Public Function FeldnamefuerSchlusselInTabelleErmitteln(ByRef SchluesselProgramm As String) As String Implements obvetorIEdifactTools90._clsMain.FeldnamefuerSchlusselInTabelleErmitteln
        COMInteropHelper.HandleString(SchluesselProgramm)
        ' The key name is processed before the managed lookup, and the managed result string is
        ' returned unchanged.
        FeldnamefuerSchlusselInTabelleErmitteln = realObject.FeldnamefuerSchlusselInTabelleErmitteln(SchluesselProgramm)
    End Function
    ''' <summary>
    ''' Both strings go through HandleString. The COM name sWertUserFeldArtikelstamm maps to the
    ''' managed WertUserFeldArtikelstamm, while the Double variant below keeps the same name on both
    ''' sides.
    ''' </summary>
    Public Function sWertUserFeldArtikelstamm(ByRef artikelnummer As String, ByRef FeldnameInTabelle As String) As String Implements obvetorIEdifactTools90._clsMain.sWertUserFeldArtikelstamm
        COMInteropHelper.HandleString(artikelnummer)
        COMInteropHelper.HandleString(FeldnameInTabelle)
        sWertUserFeldArtikelstamm = realObject.WertUserFeldArtikelstamm(artikelnummer, FeldnameInTabelle)
    End Function
    Public Function dWertUserFeldArtikelstamm(ByRef artikelnummer As String, ByRef FeldnameInTabelle As String) As Double Implements obvetorIEdifactTools90._clsMain.dWertUserFeldArtikelstamm
        COMInteropHelper.HandleString(artikelnummer)
        COMInteropHelper.HandleString(FeldnameInTabelle)
        ' The Double result comes straight from the managed dWertUserFeldArtikelstamm, with no
        ' rounding step in the wrapper.
        dWertUserFeldArtikelstamm = realObject.dWertUserFeldArtikelstamm(artikelnummer, FeldnameInTabelle)
    End Function
    ''' <summary>
    ''' All three strings go through HandleString before the managed Wert_ELBELORChargen is called. The
    ''' COM name carries an extra leading s.
    ''' </summary>
    Public Function sWert_ELBELORChargen(ByRef artikelnummer As String, ByRef charge As String, ByRef FeldnameInTabelle As String) As String Implements obvetorIEdifactTools90._clsMain.sWert_ELBELORChargen
        COMInteropHelper.HandleString(artikelnummer)
        COMInteropHelper.HandleString(charge)
        COMInteropHelper.HandleString(FeldnameInTabelle)
        sWert_ELBELORChargen = realObject.Wert_ELBELORChargen(artikelnummer, charge, FeldnameInTabelle)
    End Function
    Public Sub EDIFehlerLoeschenAlle() Implements obvetorIEdifactTools90._clsMain.EDIFehlerLoeschenAlle
        ' The error list is cleared only through the managed object. The wrapper keeps no error
        ' state of its own, so EDIFehler, EDIFehlerSumme and EDIFehlerVektor read afterwards show
        ' whatever the managed method left.
        realObject.EDIFehlerLoeschenAlle()
    End Sub
    Public Sub EDIFehlerZuweisen() Implements obvetorIEdifactTools90._clsMain.EDIFehlerZuweisen
        ' EDIFehlerZuweisen takes no arguments, so any input it uses comes from state already on
        ' realObject.
        realObject.EDIFehlerZuweisen()
    End Sub
    Public Function vntUniversal(ByVal vlngFunction As Integer, ByRef rvntParams As System.Array) As Object Implements obvetorIEdifactTools90._clsMain.vntUniversal
        ' The cast to Object() does not copy. It succeeds for an Object() array and, through array
        ' covariance, for arrays of reference types such as String(). An array of a value type
        ' such as Integer() throws InvalidCastException. A Nothing array passes through as
        ' Nothing. vlngFunction is passed on unchanged, so the managed vntUniversalclsMain alone
        ' decides what each function number does.
        vntUniversal = realObject.vntUniversalclsMain(vlngFunction, CType(rvntParams, Object()))
    End Function
    ''' <summary>
    ''' The three PartnerGrundlagen strings keep the same names on both sides and are plain
    ''' pass-throughs, separate from the other supplier, route and shipping members.
    ''' </summary>
    Public Property sLieferantenNRPartnerGrundlagen() As String Implements obvetorIEdifactTools90._clsMain.sLieferantenNRPartnerGrundlagen
        Get
            sLieferantenNRPartnerGrundlagen = realObject.sLieferantenNRPartnerGrundlagen
        End Get
        Set(ByVal value As String)
            realObject.sLieferantenNRPartnerGrundlagen = value
        End Set
    End Property
    Public Property sTourPartnerGrundlagen() As String Implements obvetorIEdifactTools90._clsMain.sTourPartnerGrundlagen
        Get
            sTourPartnerGrundlagen = realObject.sTourPartnerGrundlagen
        End Get
        Set(ByVal value As String)
            realObject.sTourPartnerGrundlagen = value
        End Set
    End Property
    Public Property sVersandartPartnerGrundlagen() As String Implements obvetorIEdifactTools90._clsMain.sVersandartPartnerGrundlagen
        Get
            sVersandartPartnerGrundlagen = realObject.sVersandartPartnerGrundlagen
        End Get
        Set(ByVal value As String)
            realObject.sVersandartPartnerGrundlagen = value
        End Set
    End Property
    Public Function gsOpenParameters(ByRef mode As Short, ByRef mandant As OLSysIInterop90.Mandant, ByRef addIn As Object) As String Implements obvetorIEdifactTools90._clsMain.gsOpenParameters
        ' The Mandant is cast to the Sage interop wrapper and unwrapped. addIn, by contrast, is
        ' passed to the managed OpenParameters as the raw COM object. A Mandant that is not that
        ' wrapper class throws InvalidCastException, and a Nothing Mandant throws
        ' NullReferenceException.
        gsOpenParameters = realObject.OpenParameters(mode, CType(mandant, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, addIn)
    End Function
    Public Function eingabesatzEDI2(ByRef eingabesatz As String, ByRef Tabellenname As String, ByRef version As Short, ByRef EDIBelegart As String) As Boolean Implements obvetorIEdifactTools90._clsMain.eingabesatzEDI2
        ' Only the table name and document type go through HandleString here. The input record
        ' string itself is handed on untouched further down.
        COMInteropHelper.HandleString(Tabellenname)
        COMInteropHelper.HandleString(EDIBelegart)
        ' Only Tabellenname and EDIBelegart go through HandleString. eingabesatz and version are
        ' passed to the managed EingabeSatzEDI2 as received.
        eingabesatzEDI2 = realObject.EingabeSatzEDI2(eingabesatz, Tabellenname, version, EDIBelegart)
    End Function

    ''' <summary>
    ''' The BE record methods cast the COM record to the matching wrapper class in the BE.Interop
    ''' namespace and pass the unwrapped record to realObject. A record object of another
    ''' implementation throws InvalidCastException, and Nothing throws NullReferenceException. The
    ''' Boolean result comes straight from the managed method.
    ''' </summary>
    Public Function SatzBE050(ByRef be050 As obvetorIEdifactBE90.EDI_BE050) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzBE050
        ' GetRealObject is called without parentheses here and with them in the other BE methods.
        ' VB treats both forms of a parameterless function call the same way.
        SatzBE050 = realObject.SatzBE050(CType(be050, belnetor.OfficeLine.Wawi.Edifact.BE.Interop.EDI_BE050).GetRealObject)
    End Function

    Public Function SatzBE100(ByRef be100 As obvetorIEdifactBE90.EDI_BE100) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzBE100
        SatzBE100 = realObject.SatzBE100(CType(be100, belnetor.OfficeLine.Wawi.Edifact.BE.Interop.EDI_BE100).GetRealObject())
    End Function

    Public Function SatzBE105(ByRef be105 As obvetorIEdifactBE90.EDI_BE105) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzBE105
        SatzBE105 = realObject.SatzBE105(CType(be105, belnetor.OfficeLine.Wawi.Edifact.BE.Interop.EDI_BE105).GetRealObject())
    End Function

    Public Function SatzBE120(ByRef BE120 As obvetorIEdifactBE90.EDI_BE120) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzBE120
        SatzBE120 = realObject.SatzBE120(CType(BE120, belnetor.OfficeLine.Wawi.Edifact.BE.Interop.EDI_BE120).GetRealObject())
    End Function

    Public Function SatzBE200(ByRef BE200 As obvetorIEdifactBE90.EDI_BE200) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzBE200
        ' The BE record methods are independent calls, and the wrapper enforces no order among
        ' BE050, BE100, BE105, BE120, BE200, BE205 and BE280. Any sequence the managed processing
        ' needs has to be kept by the caller.
        SatzBE200 = realObject.SatzBE200(CType(BE200, belnetor.OfficeLine.Wawi.Edifact.BE.Interop.EDI_BE200).GetRealObject())
    End Function

    Public Function SatzBE205(ByRef BE205 As obvetorIEdifactBE90.EDI_BE205) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzBE205
        SatzBE205 = realObject.SatzBE205(CType(BE205, belnetor.OfficeLine.Wawi.Edifact.BE.Interop.EDI_BE205).GetRealObject())
    End Function

    Public Function SatzBE280(ByRef BE280 As obvetorIEdifactBE90.EDI_BE280) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzBE280
        SatzBE280 = realObject.SatzBE280(CType(BE280, belnetor.OfficeLine.Wawi.Edifact.BE.Interop.EDI_BE280).GetRealObject())
    End Function

    Public Function eingabesatzEDI1(ByRef eingabesatz As String, ByRef Tabellenname As String, ByRef version As Short, ByRef EDIBelegart As String) As Boolean Implements obvetorIEdifactTools90._clsMain.eingabesatzEDI1
        COMInteropHelper.HandleString(Tabellenname)
        COMInteropHelper.HandleString(EDIBelegart)
        ' This follows the same pattern as eingabesatzEDI2: eingabesatz is passed as received, and
        ' only the table name and document type go through HandleString.
        eingabesatzEDI1 = realObject.EingabeSatzEDI1(eingabesatz, Tabellenname, version, EDIBelegart)
    End Function

    ''' <summary>
    ''' The order records use the wrapper classes in the Bestellung.Interop namespace. The cast and
    ''' Nothing rules are the same as for the BE records, and the managed names use SatzBest with a
    ''' capital B.
    ''' </summary>
    Public Function Satzbest0(ByRef Best0 As obvetorIEdifactBest90.EDI_Best0) As Boolean Implements obvetorIEdifactTools90._clsMain.Satzbest0
        Satzbest0 = realObject.SatzBest0(CType(Best0, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_Best0).GetRealObject())
    End Function

    Public Function Satzbest120(ByRef Best120 As obvetorIEdifactBest90.EDI_Best120) As Boolean Implements obvetorIEdifactTools90._clsMain.Satzbest120
        ' Each order record method forwards exactly one record and returns the managed Boolean. A
        ' False result goes back to COM without the wrapper raising an error.
        Satzbest120 = realObject.SatzBest120(CType(Best120, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_Best120).GetRealObject())
    End Function

    Public Function Satzbest50(ByRef Best50 As obvetorIEdifactBest90.EDI_Best50) As Boolean Implements obvetorIEdifactTools90._clsMain.Satzbest50
        Satzbest50 = realObject.SatzBest50(CType(Best50, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_Best50).GetRealObject())
    End Function

    Public Function Satzbest190(ByRef best190 As obvetorIEdifactBest90.EDI_Best190) As Boolean Implements obvetorIEdifactTools90._clsMain.Satzbest190
        Satzbest190 = realObject.SatzBest190(CType(best190, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_Best190).GetRealObject())
    End Function

    Public Function Satzbest290(ByRef best290 As obvetorIEdifactBest90.EDI_Best290) As Boolean Implements obvetorIEdifactTools90._clsMain.Satzbest290
        Satzbest290 = realObject.SatzBest290(CType(best290, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_Best290).GetRealObject())
    End Function

    Public Function SatzbestPos(ByRef BestPos As obvetorIEdifactBest90.EDI_BestPos) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzbestPos
        ' The position and position-text records use the same unwrap as the numbered order
        ' records. Nothing in the wrapper ties a text record to the position record sent before
        ' it.
        SatzbestPos = realObject.SatzBestPos(CType(BestPos, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_BestPos).GetRealObject())
    End Function

    Public Function SatzbestPosText(ByRef BestPosText As obvetorIEdifactBest90.EDI_BestPosText) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzbestPosText
        SatzbestPosText = realObject.SatzBestPosText(CType(BestPosText, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_BestPosText).GetRealObject())
    End Function

    Public Function Satzbest110(ByRef Best110 As obvetorIEdifactBest90.EDI_Best110) As Boolean Implements obvetorIEdifactTools90._clsMain.Satzbest110
        Satzbest110 = realObject.SatzBest110(CType(Best110, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_Best110).GetRealObject())
    End Function

    Public Function Satzbest115(ByRef Best115 As obvetorIEdifactBest90.EDI_Best115) As Boolean Implements obvetorIEdifactTools90._clsMain.Satzbest115
        Satzbest115 = realObject.SatzBest115(CType(Best115, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_Best115).GetRealObject())
    End Function

    Public Function Satzbest130(ByRef Best130 As obvetorIEdifactBest90.EDI_Best130) As Boolean Implements obvetorIEdifactTools90._clsMain.Satzbest130
        Satzbest130 = realObject.SatzBest130(CType(Best130, belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop.EDI_Best130).GetRealObject())
    End Function
    Public Property BE_FehlerSumme() As Integer Implements obvetorIEdifactTools90._clsMain.BE_FehlerSumme
        Get
            ' The BE error members use the setter parameter name Wert and forward to underscored
            ' managed members. They are separate from EDIFehler and EDIFehlerSumme above, and the
            ' wrapper does not add one count into the other.
            BE_FehlerSumme = realObject._BE_FehlerSumme
        End Get
        Set(ByVal Wert As Integer)
            realObject._BE_FehlerSumme = Wert
        End Set
    End Property
    Public Property BE_Fehler() As Integer Implements obvetorIEdifactTools90._clsMain.BE_Fehler
        Get
            BE_Fehler = realObject._BE_Fehler
        End Get
        Set(ByVal Wert As Integer)
            realObject._BE_Fehler = Wert
        End Set
    End Property
    Public Property BE_Fehlertext() As String Implements obvetorIEdifactTools90._clsMain.BE_Fehlertext
        Get
            BE_Fehlertext = realObject._BE_Fehlertext
        End Get
        Set(ByVal Wert As String)
            realObject._BE_Fehlertext = Wert
        End Set
    End Property
    Public Property bWarenempfIstAuftraggeber() As Boolean Implements obvetorIEdifactTools90._clsMain.bWarenempfIstAuftraggeber
        Get
            ' This flag is stored on realObject through the underscored member. The wrapper
            ' changes it only when a COM client assigns it.
            bWarenempfIstAuftraggeber = realObject._bWarenempfIstAuftraggeber
        End Get
        Set(ByVal Wert As Boolean)
            realObject._bWarenempfIstAuftraggeber = Wert
        End Set
    End Property
    ''' <summary>
    ''' The IO records follow the same cast-and-unwrap pattern, using the wrapper classes in the
    ''' IO.Interop namespace.
    ''' </summary>
    Public Function SatzIO050(ByRef IO050 As obvetorIEdifactIO90.EDI_IO050) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIO050
        SatzIO050 = realObject.SatzIO050(CType(IO050, belnetor.OfficeLine.Wawi.Edifact.IO.Interop.EDI_IO050).GetRealObject())
    End Function
    Public Function SatzIO100(ByRef IO100 As obvetorIEdifactIO90.EDI_IO100) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIO100
        ' Like SatzIO050, this returns the managed Boolean unchanged. A record that is not the
        ' IO.Interop wrapper fails at the cast before the managed method is reached.
        SatzIO100 = realObject.SatzIO100(CType(IO100, belnetor.OfficeLine.Wawi.Edifact.IO.Interop.EDI_IO100).GetRealObject())
    End Function
    Public Function SatzIO110(ByRef IO110 As obvetorIEdifactIO90.EDI_IO110) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIO110
        SatzIO110 = realObject.SatzIO110(CType(IO110, belnetor.OfficeLine.Wawi.Edifact.IO.Interop.EDI_IO110).GetRealObject())
    End Function
    Public Function SatzIO115(ByRef IO115 As obvetorIEdifactIO90.EDI_IO115) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIO115
        SatzIO115 = realObject.SatzIO115(CType(IO115, belnetor.OfficeLine.Wawi.Edifact.IO.Interop.EDI_IO115).GetRealObject())
    End Function
    Public Function SatzIO120(ByRef IO120 As obvetorIEdifactIO90.EDI_IO120) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIO120
        SatzIO120 = realObject.SatzIO120(CType(IO120, belnetor.OfficeLine.Wawi.Edifact.IO.Interop.EDI_IO120).GetRealObject())
    End Function
    Public Function SatzIO200(ByRef IO200 As obvetorIEdifactIO90.EDI_IO200) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIO200
        SatzIO200 = realObject.SatzIO200(CType(IO200, belnetor.OfficeLine.Wawi.Edifact.IO.Interop.EDI_IO200).GetRealObject())
    End Function
    Public Function SatzIO210(ByRef IO210 As obvetorIEdifactIO90.EDI_IO210) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIO210
        SatzIO210 = realObject.SatzIO210(CType(IO210, belnetor.OfficeLine.Wawi.Edifact.IO.Interop.EDI_IO210).GetRealObject())
    End Function
    Public Function SatzIO220(ByRef IO220 As obvetorIEdifactIO90.EDI_IO220) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIO220
        SatzIO220 = realObject.SatzIO220(CType(IO220, belnetor.OfficeLine.Wawi.Edifact.IO.Interop.EDI_IO220).GetRealObject())
    End Function
    Public Function SatzIO300(ByRef IO300 As obvetorIEdifactIO90.EDI_IO300) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIO300
        ' The IO record methods impose no order on one another. Each call stands alone and only
        ' affects realObject through the managed method it calls.
        SatzIO300 = realObject.SatzIO300(CType(IO300, belnetor.OfficeLine.Wawi.Edifact.IO.Interop.EDI_IO300).GetRealObject())
    End Function
    ''' <summary>
    ''' VB names are not case-sensitive, so SatzIl050 still matches SatzIL050 in the Implements
    ''' clause and in the return assignment. The IL records unwrap through the IL.Interop wrapper
    ''' classes.
    ''' </summary>
    Public Function SatzIl050(ByRef IL050 As obvetorIEdifactIL90.EDI_IL050) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL050
        SatzIl050 = realObject.SatzIL050(CType(IL050, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL050).GetRealObject())
    End Function
    Public Function SatzIL100(ByRef IL100 As obvetorIEdifactIL90.EDI_IL100) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL100
        ' Apart from the case of the method name, the IL record methods are built the same way as
        ' SatzIl050 above. Each unwraps one record and returns the managed Boolean.
        SatzIL100 = realObject.SatzIL100(CType(IL100, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL100).GetRealObject())
    End Function
    Public Function SatzIL110(ByRef IL110 As obvetorIEdifactIL90.EDI_IL110) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL110
        SatzIL110 = realObject.SatzIL110(CType(IL110, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL110).GetRealObject())
    End Function
    Public Function SatzIL120(ByRef IL120 As obvetorIEdifactIL90.EDI_IL120) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL120
        SatzIL120 = realObject.SatzIL120(CType(IL120, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL120).GetRealObject())
    End Function
    Public Function SatzIL140(ByRef IL140 As obvetorIEdifactIL90.EDI_IL140) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL140
        SatzIL140 = realObject.SatzIL140(CType(IL140, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL140).GetRealObject())
    End Function
    Public Function SatzIL145(ByRef IL145 As obvetorIEdifactIL90.EDI_IL145) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL145
        SatzIL145 = realObject.SatzIL145(CType(IL145, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL145).GetRealObject())
    End Function
    Public Function SatzIL150(ByRef IL150 As obvetorIEdifactIL90.EDI_IL150) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL150
        SatzIL150 = realObject.SatzIL150(CType(IL150, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL150).GetRealObject())
    End Function
    Public Function SatzIL190(ByRef IL190 As obvetorIEdifactIL90.EDI_IL190) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL190
        SatzIL190 = realObject.SatzIL190(CType(IL190, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL190).GetRealObject())
    End Function
    Public Function SatzIL200(ByRef IL200 As obvetorIEdifactIL90.EDI_IL200) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL200
        SatzIL200 = realObject.SatzIL200(CType(IL200, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL200).GetRealObject())
    End Function
    Public Function SatzIL210(ByRef IL210 As obvetorIEdifactIL90.EDI_IL210) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL210
        SatzIL210 = realObject.SatzIL210(CType(IL210, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL210).GetRealObject())
    End Function
    Public Function SatzIL220(ByRef IL220 As obvetorIEdifactIL90.EDI_IL220) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL220
        SatzIL220 = realObject.SatzIL220(CType(IL220, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL220).GetRealObject())
    End Function
    Public Function SatzIL240(ByRef IL240 As obvetorIEdifactIL90.EDI_IL240) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL240
        SatzIL240 = realObject.SatzIL240(CType(IL240, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL240).GetRealObject())
    End Function
    Public Function SatzIL300(ByRef IL300 As obvetorIEdifactIL90.EDI_IL300) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIL300
        SatzIL300 = realObject.SatzIL300(CType(IL300, belnetor.OfficeLine.Wawi.Edifact.IL.Interop.EDI_IL300).GetRealObject())
    End Function
    ''' <summary>
    ''' The IV records follow the same cast-and-unwrap pattern, using the IV.Interop wrapper
    ''' classes.
    ''' </summary>
    Public Function SatzIV050(ByRef IV050 As obvetorIEdifactIV90.EDI_IV050) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIV050
        SatzIV050 = realObject.SatzIV050(CType(IV050, belnetor.OfficeLine.Wawi.Edifact.IV.Interop.EDI_IV050).GetRealObject())
    End Function
    ''' <summary>
    ''' Satz IV100
    ''' </summary>
    Public Function SatzIV100(ByRef IV100 As obvetorIEdifactIV90.EDI_IV100) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIV100
        ' The IV methods pass the unwrapped record alone. The document stored through oBeleg is
        ' not added to the call by the wrapper.
        SatzIV100 = realObject.SatzIV100(CType(IV100, belnetor.OfficeLine.Wawi.Edifact.IV.Interop.EDI_IV100).GetRealObject())
    End Function
    ''' <summary>
    ''' Satz IV105
    ''' </summary>
    Public Function SatzIV105(ByRef IV105 As obvetorIEdifactIV90.EDI_IV105) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIV105
        SatzIV105 = realObject.SatzIV105(CType(IV105, belnetor.OfficeLine.Wawi.Edifact.IV.Interop.EDI_IV105).GetRealObject())
    End Function
    Public Function SatzIV120(ByRef IV120 As obvetorIEdifactIV90.EDI_IV120) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIV120
        SatzIV120 = realObject.SatzIV120(CType(IV120, belnetor.OfficeLine.Wawi.Edifact.IV.Interop.EDI_IV120).GetRealObject())
    End Function
    Public Function SatzIV200(ByRef IV200 As obvetorIEdifactIV90.EDI_IV200) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIV200
        SatzIV200 = realObject.SatzIV200(CType(IV200, belnetor.OfficeLine.Wawi.Edifact.IV.Interop.EDI_IV200).GetRealObject())
    End Function
    Public Function SatzIV225(ByRef IV225 As obvetorIEdifactIV90.EDI_IV225) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzIV225
        SatzIV225 = realObject.SatzIV225(CType(IV225, belnetor.OfficeLine.Wawi.Edifact.IV.Interop.EDI_IV225).GetRealObject())
    End Function
    ''' <summary>
    ''' The SR records follow the same cast-and-unwrap pattern, using the SR.Interop wrapper
    ''' classes.
    ''' </summary>
    Public Function SatzSR050(ByRef SR050 As obvetorIEdifactSR90.EDI_SR050) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzSR050
        SatzSR050 = realObject.SatzSR050(CType(SR050, belnetor.OfficeLine.Wawi.Edifact.SR.Interop.EDI_SR050).GetRealObject())
    End Function
    Public Function SatzSR100(ByRef SR100 As obvetorIEdifactSR90.EDI_SR100) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzSR100
        ' The SR methods, like the other record groups, return the managed Boolean as it is and
        ' add no error handling of their own.
        SatzSR100 = realObject.SatzSR100(CType(SR100, belnetor.OfficeLine.Wawi.Edifact.SR.Interop.EDI_SR100).GetRealObject())
    End Function
    Public Function SatzSR105(ByRef SR105 As obvetorIEdifactSR90.EDI_SR105) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzSR105
        SatzSR105 = realObject.SatzSR105(CType(SR105, belnetor.OfficeLine.Wawi.Edifact.SR.Interop.EDI_SR105).GetRealObject())
    End Function
    Public Function SatzSR120(ByRef SR120 As obvetorIEdifactSR90.EDI_SR120) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzSR120
        SatzSR120 = realObject.SatzSR120(CType(SR120, belnetor.OfficeLine.Wawi.Edifact.SR.Interop.EDI_SR120).GetRealObject())
    End Function
    Public Function SatzSR200(ByRef SR200 As obvetorIEdifactSR90.EDI_SR200) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzSR200
        SatzSR200 = realObject.SatzSR200(CType(SR200, belnetor.OfficeLine.Wawi.Edifact.SR.Interop.EDI_SR200).GetRealObject())
    End Function
    ''' <summary>
    ''' The ZA records follow the same cast-and-unwrap pattern, using the ZA.Interop wrapper
    ''' classes.
    ''' </summary>
    Public Function SatzZA050(ByRef ZA050 As obvetorIEdifactZA90.EDI_ZA050) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzZA050
        SatzZA050 = realObject.SatzZA050(CType(ZA050, belnetor.OfficeLine.Wawi.Edifact.ZA.Interop.EDI_ZA050).GetRealObject())
    End Function
    Public Function SatzZA100(ByRef ZA100 As obvetorIEdifactZA90.EDI_ZA100) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzZA100
        ' Each ZA record is cast to the ZA.Interop wrapper before unwrapping. A Nothing record
        ' throws NullReferenceException before the managed SatzZA method runs.
        SatzZA100 = realObject.SatzZA100(CType(ZA100, belnetor.OfficeLine.Wawi.Edifact.ZA.Interop.EDI_ZA100).GetRealObject())
    End Function
    Public Function SatzZA120(ByRef ZA120 As obvetorIEdifactZA90.EDI_ZA120) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzZA120
        SatzZA120 = realObject.SatzZA120(CType(ZA120, belnetor.OfficeLine.Wawi.Edifact.ZA.Interop.EDI_ZA120).GetRealObject())
    End Function
    Public Function SatzZA200(ByRef ZA200 As obvetorIEdifactZA90.EDI_ZA200) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzZA200
        SatzZA200 = realObject.SatzZA200(CType(ZA200, belnetor.OfficeLine.Wawi.Edifact.ZA.Interop.EDI_ZA200).GetRealObject())
    End Function
    Public Function SatzZA250(ByRef ZA250 As obvetorIEdifactZA90.EDI_ZA250) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzZA250
        SatzZA250 = realObject.SatzZA250(CType(ZA250, belnetor.OfficeLine.Wawi.Edifact.ZA.Interop.EDI_ZA250).GetRealObject())
    End Function
    Public Function SatzZA300(ByRef ZA300 As obvetorIEdifactZA90.EDI_ZA300) As Boolean Implements obvetorIEdifactTools90._clsMain.SatzZA300
        SatzZA300 = realObject.SatzZA300(CType(ZA300, belnetor.OfficeLine.Wawi.Edifact.ZA.Interop.EDI_ZA300).GetRealObject())
    End Function

    Public Property PRArtikelnummer As String Implements obvetorIEdifactTools90._clsMain.PRArtikelnummer
        Get
            ' The PR properties from here to cPRWert2 each forward to the managed member of the
            ' same name with a leading underscore, prefix letters included. AusgabeSatzPR receives
            ' none of them as arguments, so they reach it only as state on realObject.
            Return realObject._PRArtikelnummer
        End Get
        Set(value As String)
            realObject._PRArtikelnummer = value
        End Set
    End Property
    Public Property PRMatchcode As String Implements obvetorIEdifactTools90._clsMain.PRMatchcode
        Get
            Return realObject._PRMatchcode
        End Get
        Set(value As String)
            realObject._PRMatchcode = value
        End Set
    End Property
    Public Property PRArtikelgruppe As String Implements obvetorIEdifactTools90._clsMain.PRArtikelgruppe
        Get
            Return realObject._PRArtikelgruppe
        End Get
        Set(value As String)
            realObject._PRArtikelgruppe = value
        End Set
    End Property
    Public Property PREANNummer As String Implements obvetorIEdifactTools90._clsMain.PREANNummer
        Get
            Return realObject._PREANNummer
        End Get
        Set(value As String)
            realObject._PREANNummer = value
        End Set
    End Property
    Public Property PRAuspraegung1 As String Implements obvetorIEdifactTools90._clsMain.PRAuspraegung1
        Get
            Return realObject._PRAuspraegung1
        End Get
        Set(value As String)
            realObject._PRAuspraegung1 = value
        End Set
    End Property
    Public Property PRAuspraegung2 As String Implements obvetorIEdifactTools90._clsMain.PRAuspraegung2
        Get
            Return realObject._PRAuspraegung2
        End Get
        Set(value As String)
            realObject._PRAuspraegung2 = value
        End Set
    End Property
    Public Property PRBezeichnung1 As String Implements obvetorIEdifactTools90._clsMain.PRBezeichnung1
        Get
            Return realObject._PRBezeichnung1
        End Get
        Set(value As String)
            realObject._PRBezeichnung1 = value
        End Set
    End Property
    Public Property PRBezeichnung2 As String Implements obvetorIEdifactTools90._clsMain.PRBezeichnung2
        Get
            Return realObject._PRBezeichnung2
        End Get
        Set(value As String)
            realObject._PRBezeichnung2 = value
        End Set
    End Property
    Public Property PRHArtikelnummer As String Implements obvetorIEdifactTools90._clsMain.PRHArtikelnummer
        Get
            Return realObject._PRHArtikelnummer
        End Get
        Set(value As String)
            realObject._PRHArtikelnummer = value
        End Set
    End Property
    Public Property PRSteuerklasse As Short Implements obvetorIEdifactTools90._clsMain.PRSteuerklasse
        Get
            ' The tax class is a Short and is stored as given. The wrapper does not look up a rate
            ' for it or fill cSteuersatzcurVK from it.
            Return realObject._PRSteuerklasse
        End Get
        Set(value As Short)
            realObject._PRSteuerklasse = value
        End Set
    End Property
    Public Property PRPreiseinheitVK As Short Implements obvetorIEdifactTools90._clsMain.PRPreiseinheitVK
        Get
            Return realObject._PRPreiseinheitVK
        End Get
        Set(value As Short)
            realObject._PRPreiseinheitVK = value
        End Set
    End Property
    Public Property PRVerkaufsmengeneinheit As String Implements obvetorIEdifactTools90._clsMain.PRVerkaufsmengeneinheit
        Get
            Return realObject._PRVerkaufsmengeneinheit
        End Get
        Set(value As String)
            realObject._PRVerkaufsmengeneinheit = value
        End Set
    End Property
    Public Property PRMengenart As Short Implements obvetorIEdifactTools90._clsMain.PRMengenart
        Get
            Return realObject._PRMengenart
        End Get
        Set(value As Short)
            realObject._PRMengenart = value
        End Set
    End Property
    Public Property PRDezimalstellenVK As Short Implements obvetorIEdifactTools90._clsMain.PRDezimalstellenVK
        Get
            ' The number of VK decimal places is only stored. The wrapper does not use it to round
            ' cPREinzelpreisVK or any other value.
            Return realObject._PRDezimalstellenVK
        End Get
        Set(value As Short)
            realObject._PRDezimalstellenVK = value
        End Set
    End Property
    Public Property PRArtikelgruppenBezeichnung As String Implements obvetorIEdifactTools90._clsMain.PRArtikelgruppenBezeichnung
        Get
            Return realObject._PRArtikelgruppenBezeichnung
        End Get
        Set(value As String)
            realObject._PRArtikelgruppenBezeichnung = value
        End Set
    End Property
    ''' <summary>
    ''' The type is Decimal on both sides, so the price reaches the managed object without the CDec
    ''' rounding used for the Double amounts.
    ''' </summary>
    Public Property cPREinzelpreisVK As Decimal Implements obvetorIEdifactTools90._clsMain.cPREinzelpreisVK
        Get
            Return realObject._cPREinzelpreisVK
        End Get
        Set(value As Decimal)
            realObject._cPREinzelpreisVK = value
        End Set
    End Property
    Public Property iPRListeIDVK As Short Implements obvetorIEdifactTools90._clsMain.iPRListeIDVK
        Get
            Return realObject._iPRListeIDVK
        End Get
        Set(value As Short)
            realObject._iPRListeIDVK = value
        End Set
    End Property
    Public Property cPREinzelpreisENDV As Decimal Implements obvetorIEdifactTools90._clsMain.cPREinzelpreisENDV
        Get
            ' The VK and ENDV values form two parallel sets: price, price list ID, currency code,
            ' validity dates, a Boolean next to the end date, and tax rate. The ENDV set has three
            ' more members further down with no VK counterpart. The wrapper never copies one set
            ' into the other.
            Return realObject._cPREinzelpreisENDV
        End Get
        Set(value As Decimal)
            realObject._cPREinzelpreisENDV = value
        End Set
    End Property
    Public Property iPRListeIDENDV As Short Implements obvetorIEdifactTools90._clsMain.iPRListeIDENDV
        Get
            Return realObject._iPRListeIDENDV
        End Get
        Set(value As Short)
            realObject._iPRListeIDENDV = value
        End Set
    End Property
    Public Property sPRWkzVK As String Implements obvetorIEdifactTools90._clsMain.sPRWkzVK
        Get
            Return realObject._sPRWkzVK
        End Get
        Set(value As String)
            realObject._sPRWkzVK = value
        End Set
    End Property
    Public Property dPreislisteVonVK As Date Implements obvetorIEdifactTools90._clsMain.dPreislisteVonVK
        Get
            ' The wrapper does not check that the Von date lies before the Bis date. Each date is
            ' stored as given, independently of the other.
            Return realObject._dPreislisteVonVK
        End Get
        Set(value As Date)
            realObject._dPreislisteVonVK = value
        End Set
    End Property
    Public Property dPreislisteBisVK As Date Implements obvetorIEdifactTools90._clsMain.dPreislisteBisVK
        Get
            Return realObject._dPreislisteBisVK
        End Get
        Set(value As Date)
            realObject._dPreislisteBisVK = value
        End Set
    End Property
    Public Property bPreislisteBisVK As Boolean Implements obvetorIEdifactTools90._clsMain.bPreislisteBisVK
        Get
            ' The Boolean next to the Bis date is a separate member. The wrapper does not set or
            ' clear it when dPreislisteBisVK changes.
            Return realObject._bPreislisteBisVK
        End Get
        Set(value As Boolean)
            realObject._bPreislisteBisVK = value
        End Set
    End Property
    Public Property cSteuersatzcurVK As Decimal Implements obvetorIEdifactTools90._clsMain.cSteuersatzcurVK
        Get
            Return realObject._cSteuersatzcurVK
        End Get
        Set(value As Decimal)
            realObject._cSteuersatzcurVK = value
        End Set
    End Property
    Public Property sPRWkzENDV As String Implements obvetorIEdifactTools90._clsMain.sPRWkzENDV
        Get
            Return realObject._sPRWkzENDV
        End Get
        Set(value As String)
            realObject._sPRWkzENDV = value
        End Set
    End Property
    Public Property dPreislisteVonENDV As Date Implements obvetorIEdifactTools90._clsMain.dPreislisteVonENDV
        Get
            Return realObject._dPreislisteVonENDV
        End Get
        Set(value As Date)
            realObject._dPreislisteVonENDV = value
        End Set
    End Property
    Public Property dPreislisteBisENDV As Date Implements obvetorIEdifactTools90._clsMain.dPreislisteBisENDV
        Get
            Return realObject._dPreislisteBisENDV
        End Get
        Set(value As Date)
            realObject._dPreislisteBisENDV = value
        End Set
    End Property
    Public Property bPreislisteBisENDV As Boolean Implements obvetorIEdifactTools90._clsMain.bPreislisteBisENDV
        Get
            Return realObject._bPreislisteBisENDV
        End Get
        Set(value As Boolean)
            realObject._bPreislisteBisENDV = value
        End Set
    End Property
    Public Property cSteuersatzcurENDV As Decimal Implements obvetorIEdifactTools90._clsMain.cSteuersatzcurENDV
        Get
            Return realObject._cSteuersatzcurENDV
        End Get
        Set(value As Decimal)
            realObject._cSteuersatzcurENDV = value
        End Set
    End Property
    Public Property nPRNachkommastellenENDV As Short Implements obvetorIEdifactTools90._clsMain.nPRNachkommastellenENDV
        Get
            ' nPRNachkommastellenENDV is separate from PRDezimalstellenVK above. Both are Shorts,
            ' and the wrapper does not keep them equal.
            Return realObject._nPRNachkommastellenENDV
        End Get
        Set(value As Short)
            realObject._nPRNachkommastellenENDV = value
        End Set
    End Property
    Public Property bPRBruttopreisENDV As Boolean Implements obvetorIEdifactTools90._clsMain.bPRBruttopreisENDV
        Get
            ' The gross-price and discount flags below exist only for ENDV. Setting them does not
            ' affect any VK value in the wrapper.
            Return realObject._bPRBruttopreisENDV
        End Get
        Set(value As Boolean)
            realObject._bPRBruttopreisENDV = value
        End Set
    End Property
    Public Property bPRRabattfaehigENDV As Boolean Implements obvetorIEdifactTools90._clsMain.bPRRabattfaehigENDV
        Get
            Return realObject._bPRRabattfaehigENDV
        End Get
        Set(value As Boolean)
            realObject._bPRRabattfaehigENDV = value
        End Set
    End Property
    Public Property PRText1 As String Implements obvetorIEdifactTools90._clsMain.PRText1
        Get
            Return realObject._PRText1
        End Get
        Set(value As String)
            realObject._PRText1 = value
        End Set
    End Property
    Public Property PRText2 As String Implements obvetorIEdifactTools90._clsMain.PRText2
        Get
            Return realObject._PRText2
        End Get
        Set(value As String)
            realObject._PRText2 = value
        End Set
    End Property
    Public Property PRText3 As String Implements obvetorIEdifactTools90._clsMain.PRText3
        Get
            Return realObject._PRText3
        End Get
        Set(value As String)
            realObject._PRText3 = value
        End Set
    End Property
    Public Property PRURSPRUNGLAND As String Implements obvetorIEdifactTools90._clsMain.PRURSPRUNGLAND
        Get
            Return realObject._PRURSPRUNGLAND
        End Get
        Set(value As String)
            realObject._PRURSPRUNGLAND = value
        End Set
    End Property
    Public Property cPRWert1 As Decimal Implements obvetorIEdifactTools90._clsMain.cPRWert1
        Get
            ' cPRWert1 and cPRWert2 are Decimal on the COM side, so they avoid the CDec rounding
            ' applied to the indexed Double amounts.
            Return realObject._cPRWert1
        End Get
        Set(value As Decimal)
            realObject._cPRWert1 = value
        End Set
    End Property
    Public Property cPRWert2 As Decimal Implements obvetorIEdifactTools90._clsMain.cPRWert2
        Get
            Return realObject._cPRWert2
        End Get
        Set(value As Decimal)
            realObject._cPRWert2 = value
        End Set
    End Property
    Public Function AusgabeSatzPR(ByRef version As Short, ByRef Tabellenname As String, ByRef Satzlaenge As Short, ByRef EDIBelegart As String) As String Implements obvetorIEdifactTools90._clsMain.AusgabeSatzPR
        ' The table name and document type are processed as in AusgabeSatzEDI1, while version and
        ' Satzlaenge pass through unchanged.
        COMInteropHelper.HandleString(Tabellenname)
        COMInteropHelper.HandleString(EDIBelegart)
        ' This uses the same managed AusgabeSatzEDI1 as the method above but passes Nothing for
        ' the document. There is no cast or unwrap on this path, and the COM caller needs no
        ' AbfBeleg. The managed routine therefore runs without a document here.
        AusgabeSatzPR = realObject.AusgabeSatzEDI1(version, Tabellenname, Satzlaenge, EDIBelegart, Nothing)
    End Function
    Public Function gReset(ByRef oMan As OLSysIInterop90.Mandant) As Boolean Implements obvetorIEdifactTools90._clsMain.gReset
        ' This maps to the managed EDIReset. The Mandant is unwrapped the same way as in
        ' gsOpenParameters, so the same cast and Nothing rules apply.
        gReset = realObject.EDIReset(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject)
    End Function

    Public Property AddInRevision As String Implements obvetorIEdifactTools90._clsMain.AddInRevision
        Get
            ' AddInRevision is a plain string member on realObject. The wrapper never fills it
            ' itself, so it holds whatever a COM client or managed code last set.
            Return realObject._AddInRevision
        End Get
        Set(value As String)
            realObject._AddInRevision = value
        End Set
    End Property

    Public Function BelegpositionenLoeschen(ByRef beleg As OLAbfIBeleg90.AbfBeleg) As OLAbfIBeleg90.AbfBeleg Implements obvetorIEdifactTools90._clsMain.BelegpositionenLoeschen
        ' The managed result is wrapped in a new AbfBeleg wrapper on every call. The object handed
        ' back to COM is never the wrapper that was passed in, even when both refer to the same
        ' managed document. A caller that keeps the old reference keeps the old wrapper.
        BelegpositionenLoeschen = New Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg(realObject.BelegpositionenLoeschen(CType(beleg, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg).GetRealObject))
    End Function

    Public Sub SetMengeart(belegPosition As OLAbfIBeleg90.AbfBelegPosition, mengeArt As Short) Implements obvetorIEdifactTools90._clsMain.SetMengeart
        ' Unlike most methods here, these parameters are ByVal, which is also the default when
        ' none is written. The position is unwrapped the same way as in the document methods, and
        ' mengeArt is passed through unchanged.
        realObject.SetMengeart(CType(belegPosition, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBelegPosition).GetRealObject, mengeArt)
    End Sub

    Public Sub RahmenvertragZuordnungAutomatisch(ByVal oMan As OLSysIInterop90.Mandant, ByVal beleg As OLAbfIBeleg90.AbfBeleg, ByVal belegPosition As OLAbfIBeleg90.AbfBelegPosition) Implements obvetorIEdifactTools90._clsMain.RahmenvertragZuordnungAutomatisch
        ' Arguments are evaluated left to right. A bad Mandant therefore fails before the
        ' document, and the document before the position. Any failure throws before the managed
        ' method is entered.
        realObject.RahmenvertragZuordnungAutomatisch(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, CType(beleg, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg).GetRealObject, CType(belegPosition, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBelegPosition).GetRealObject)
    End Sub

    ''' <summary>
    ''' Arguments evaluate left to right, as in RahmenvertragZuordnungAutomatisch. A bad Mandant
    ''' fails first, then the position, then the user field collection, all before the managed
    ''' method is entered.
    ''' </summary>
    Public Sub CopyUserFieldsEdifactToBelegPosition(oMan As OLSysIInterop90.Mandant, belegPosition As OLAbfIBeleg90.AbfBelegPosition, userfieldsEDI As OLSysIInterop90.UserPropertyCollection) Implements obvetorIEdifactTools90._clsMain.CopyUserFieldsEdifactToBelegPosition
        ' The user field collection must be the Sage UserPropertyCollection wrapper so it can be
        ' unwrapped. Any other implementation of the OLSysIInterop90 interface throws
        ' InvalidCastException.
        realObject.CopyUserFieldsEdifactToBelegPosition(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, CType(belegPosition, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBelegPosition).GetRealObject, CType(userfieldsEDI, Renlarex.OfficeLine.Interop90.UserPropertyCollection).GetRealObject)
    End Sub

    ''' <summary>
    ''' The order of failure is the same here: Mandant, then document, then collection, each cast
    ''' and unwrapped before the managed call.
    ''' </summary>
    Public Sub CopyUserFieldsEdifactToBeleg(oMan As OLSysIInterop90.Mandant, beleg As OLAbfIBeleg90.AbfBeleg, userfieldsEDI As OLSysIInterop90.UserPropertyCollection) Implements obvetorIEdifactTools90._clsMain.CopyUserFieldsEdifactToBeleg
        ' This follows the same unwrap pattern as CopyUserFieldsEdifactToBelegPosition, applied to
        ' the document instead of a position.
        realObject.CopyUserFieldsEdifactToBeleg(CType(oMan, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, CType(beleg, Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg).GetRealObject, CType(userfieldsEDI, Renlarex.OfficeLine.Interop90.UserPropertyCollection).GetRealObject)
    End Sub

    ''' <summary>
    ''' erfassungsart is ByVal and reaches the managed method unchanged. Only isDataService can
    ''' carry a changed value back to the COM caller.
    ''' </summary>
    Public Function GetNewAbfBeleg(erfassungsart As OLAbfITool90.AbfErfassungsart, ByRef isDataService As Boolean) As OLAbfIBeleg90.AbfBeleg Implements obvetorIEdifactTools90._clsMain.GetNewAbfBeleg
        ' Each call wraps the managed result in a new wrapper, so two calls never return the same
        ' COM object. isDataService is passed on by reference as received.
        GetNewAbfBeleg = New Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg(realObject.GetNewAbfBeleg(erfassungsart, isDataService))
    End Function


End Class
End Namespace
