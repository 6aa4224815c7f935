Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Shared
Imports System.Data.Common
Imports Renlarex.OfficeLine.Engine
Imports System.Runtime.InteropServices
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Wawi.Edifact.BE
Imports belnetor.OfficeLine.Wawi.Edifact.Bestellung
Imports belnetor.OfficeLine.Wawi.Edifact.IL
Imports belnetor.OfficeLine.Wawi.Edifact.IO
Imports belnetor.OfficeLine.Wawi.Edifact.IV
Imports belnetor.OfficeLine.Wawi.Edifact.SR
Imports belnetor.OfficeLine.Wawi.Edifact.ZA

''' <summary>
''' Die Klasse clsMain enthält das Hauptprogramm
''' </summary>
<ComVisible(False)>
Partial Public Class clsMain
    ''' <summary>
    ''' muss zum MIGROS-Lieferantenlogin passen!
    ''' </summary>
    Public Const _MIGROSVariante As Short = 2



    Public _globalVersion As Short ' reliversion abspeichern
    Public _programmversion As Short 'wir benötigen das für die unterscheidung, ob V2.1 oder V2.2 Programm

    Public _mtestID As Integer 'Test-ID beim Bestellstatus M44364
    Public _imaxWerte As Short 'Für BSSTAT-Plus

    'Parameter für Testreport-Schreiben
    Public _dateinummerTestreport As Short

    'Parameter für generelles Kondensat von Fehlermessages
    '   WICHTIG: Es dürfen nur die Werte abgefragt werden, die auch in BSTAT-Plus behandelt werden
    '   Bitte nur im Notfall neue Werte einführen!

    'Integer Return-Werte
    Public _Wert1Integer As Short
    Public _Wert2Integer As Short
    Public _Wert3Integer As Short

    'Decimal Return-Werte
    Public _Wert1Decimal As Decimal
    Public _Wert2Decimal As Decimal
    Public _Wert3Decimal As Decimal

    'String Return-Werte

    'Variablen zur Übergabe aus IV5 IV20
    Public _BE_FehlerSumme As Long
    ''' <summary>
    ''' Long is wider than the private Integer counters _mEDIFehler and _mEDIFehlerSumme, so copying
    ''' a value above 2,147,483,647 into those throws an OverflowException.
    ''' </summary>
    Public _BE_Fehler As Long

    ' Variable zur Übergabe ob Warenempfänger Auftraggeber ist. 
    Public _bWarenempfIstAuftraggeber As Boolean
#Region " - Private Variablen - "
    ''' <summary>
    ''' An Integer holds at most 2,147,483,647. Adding past that throws an OverflowException unless
    ''' overflow checks are turned off for the project.
    ''' </summary>
    Private _mEDIFehler As Integer
    Private _mEDIFehlerSumme As Integer

    ''' <summary>Referenz auf die Klasse Beleg zur Beleg-Engine</summary>
    Private _beleg As Beleg
    ''' <summary>Referenz auf die Klasse BelegZkd</summary>
    Private _zkd As BelegZkd

    ''' <summary>Referenz auf die Klasse BelegPosition</summary>
    Private _pos As BelegPosition

    ''' <summary>Referenz auf die Klasse BelegSteuer</summary>
    Private _steuer As BelegSteuer

    ''' <summary>Referenz auf die Klasse BelegZuschlag</summary>
    Private _zuschlag As BelegZuschlag

    ''' <summary>Referenz auf die Klasse BelegStueckliste</summary>
    Private _stck As BelegStueckliste

    ''' <summary>UPOS-Kennzeichen: 
    '''    1 - UStID
    '''    2 - Sprechende Pferde etc.
    '''    3 - Handelsreg-Nr.
    ''' </summary>
    Private _mUPOSKennzeichen As Short

    Private _mPosIndex As Integer

    ''' <summary>Allgemeiner Rabatt in %</summary>
    Private _mRelirabatt As Double

    'Für M_6 und Migros 2003, zuständig: LI, da in beiden Modulen identisch
    'Wird in IL150_LiefRech - Konstruktor gesetzt und in LILN_Lin genutzt
    'Variable kann aber auch von anderen Modulen genutzt werden

    'Für M_6 und Migros 2003, zuständig: LI, da in beiden Modulen identisch
    'Wird in IL150_LiefRech - Konstruktor gesetzt und in LILN_Lin genutzt
    'Variable kann aber auch von anderen Modulen genutzt werden

    Private _mAbkommensnummer As Short

    ''' <summary>
    ''' This is a Double, unlike the Decimal amount arrays above, so an amount such as 0.10 is held
    ''' only approximately. Sums or comparisons against the Decimal values can differ in the last
    ''' digits.
    ''' </summary>
    Private _mReliEndbetrag As Double



    ' Das ist IL210 -> Rechnungsposition 
    Private _mRsZeile As IGenericRecordset

    ' Die Liefer bzw.Rechnungslistengesamtpaletten
    Private _mLiefListGesamtPaletten As Double
    ' Die Liefer bzw.Rechnungslistengesamtmenge
    Private _mLiefListGesamtmenge As Double
    ' Die Liefer bzw.Rechnungslistengesamtpositionen
    Private _mLiefAnzPositionen As Short
    ' Die Liefer bzw.Rechnungslistengesamttextpositionen
    Private _mLiefAnzTextPositionen As Short
    ' Die Langtexte

    ' die Währung für die Liste des aktuellen Lieferscheines (Kurs+Waehrung)


    'die 3. oder weitere AHA ZKD muss unterdrückt werden
    Private _mBelegezaehler As Short

    'Rabattstufe 1, 2 und 3 
    Private _rabattstufe As Short

    ' die EAN des Rechnungsempfängers und des Reklamationsempfängers

    ' die Adressgruppe

    Private _mRGRabattSatz As Double

    ''' <summary>
    ''' Object can hold any value, and value types are boxed. Test it for equality with Equals or
    ''' after a conversion, not with Is, which compares references.
    ''' </summary>
    Private _khkwert As Object


    Private _zkd_ausgeben As Boolean

    'Für Paletten
    Private _mAnzahlPalettenfuerArtikel As Integer

    Private _mGesamtAnzahlPalettenListe As Integer
    Private _mGesamtAnzahlPalettenLieferschein As Integer

    'indexvariable für textpositionen
    ' bei teilchargen die zugehörge standardsatzart 27 - 
    Private _mPositionsnummerTeilcharge As Integer

    Private _palIDGlobal As Integer


    Private _testkennzeichen As Short

    ' Daten für Aufträge (Konditionen)

    Private _KondEbene As Long

    '' Stelle im Kreisel
    Private _KondBasis As Decimal
    Private _KondBetrag As Decimal

    Private _KonditionSatz As Decimal

    'Variable zur Aufnahme des Freitextes für die Rabatt- bzw. Konditionsbezeichnung

    'Variable zum Merken, ob KOND-Sätze vorhanden sind
    Private _konditionenExistMerken As Boolean
    'Position des Kondensats
    Private _konditionenStufe As Short
    'Merker für Aufteilung Konditionen nach Artikelpositionen
    Private _anzahlArtikelpositionen As Short
    ''' <summary>
    ''' These Decimal totals start at 0. Within the same instance they keep their values from one
    ''' document to the next unless set back to 0.
    ''' </summary>
    Private _summeKonditionenJePosition As Decimal
    Private _summeKonditionenJeBeleg As Decimal
    'Für Coop 2: NM1 11 und 12
    Private _rabatt As Short
    Private _mSteuersatzcur As Decimal
    Private _testreportSchreiben As Boolean

    Private _mEDIFehlerIndex As Short


    'beim Anlegen der Belege
    Private _mddBestellmenge As Double


    'für auftrag

    ''  Für Coop2: Kennzeichen, dass Versand durchgeführt wurde

    ' globale postion und stk und zuschlag
    Private _aktuellePos As Short
    Private _aktuelleStk As Short
    Private _aktuellerZuschlag As Short
    Private _mUSERGewichte As Boolean

    ' für SQL per Visual Basic: Tabellen angleichen
    Private Tabellenversion As Short

#End Region
#Region " - Eigenschaften - "
    'neu für CallDll
    'Bestellung

    'IO
    'IL
    'IV
    'SR
    'ZA

#End Region
#Region " - Deklarationen der Übergabeparameter für ( PRICAT08 )- "

    Public _PRSteuerklasse As Short

    Public _PRPreiseinheitVK As Short

    Public _PRDezimalstellenVK As Short

#End Region
    '
    ' PREISLISTEN
    '
#Region " - Deklarationen der Übergabeparameter für Vertriebspreisliste ( PRICAT08 )- "
    ''' <summary>
    ''' A Decimal starts at 0, so a price that was never set cannot be told apart from a price of
    ''' zero.
    ''' </summary>
    Public _cPREinzelpreisVK As Decimal 'M51763

    Public _iPRListeIDVK As Integer

    ''' <summary>
    ''' A Date cannot be Nothing. Until it is assigned it reads as Date.MinValue (1 January 0001),
    ''' so an unset date compares as earlier than any real date.
    ''' </summary>
    Public _dPreislisteVonVK As Date

    Public _dPreislisteBisVK As Date

    Public _bPreislisteBisVK As Boolean

    Public _cSteuersatzcurVK As Decimal

#End Region
#Region " - Deklarationen der Übergabeparameter für Endverbraucherpreisliste ( PRICAT08 )- "
    Public _cPREinzelpreisENDV As Decimal

    Public _iPRListeIDENDV As Integer

    Public _dPreislisteVonENDV As Date

    Public _dPreislisteBisENDV As Date

    Public _bPreislisteBisENDV As Boolean

    Public _cSteuersatzcurENDV As Decimal

    Public _bPRBruttopreisENDV As Boolean

    Public _bPRRabattfaehigENDV As Boolean

    Public _nPRNachkommastellenENDV As Integer

#End Region
#Region " - Edifact-Fehlerverarbeitung - "
    Public _PRText1 As String
    Public _PRText2 As String
    Public _PRText3 As String
#End Region

#Region " - Übergabeparameter für Preisaufschlüsselung ( PRICAT08 )- "
    Public _PRURSPRUNGLAND As String
    Public _cPRWert1 As Decimal
    Public _cPRWert2 As Decimal
#End Region
    'Bei einem Programm-Update können hier sofit die geänderten Modulnamen angefügt werden 
    Public _AddInRevision As String

#Region "Lizenzen für Branchen"

    ' Lizenz für Rechnungsanteil Ergänzung
    Public _RGLizenz As Boolean
    ' Lizenz für Aufträge, Belege AU, AU-Anhang
    Public _AULizenz As Boolean
    ' Lizenz für Lieferscheine, Belege LS
    Public _LSLizenz As Boolean
    ' Lizenz für Auftragsbestätigungen
    Public _ORLizenz As Boolean

    ' Lizenz für Belege BE
    Public _BELizenz As Boolean
    ' Lizenz für Belege LI
    Public _LILizenz As Boolean
    ' Lizenz für Belege PR 
    Public _PRLizenz As Boolean
    ' Lizenz für Belege IL
    Public _ILLizenz As Boolean
    ' Lizenz für Belege IV
    Public _IVLizenz As Boolean
    ' Lizenz für Belege IO
    Public _IOLizenz As Boolean
    ' Lizenz für Belege SR
    Public _SRLizenz As Boolean
    ' Lizenz für Belege BI
    Public _BILizenz As Boolean
    ' Lizenz für Belege BA
    Public _BALizenz As Boolean


    ''' <summary>
    ''' Like every licence flag in this region, this is False until a value is assigned.
    ''' </summary>
    Public _WELizenz As Boolean

    ' Lizenz für Belege AR
    Public _ARLizenz As Boolean

    ' Lizenz für Belege ZA
    Public _ZALizenz As Boolean

    ' Lizenz für Belege RI
    Public _RILizenz As Boolean

#End Region

#Region "Edifact Bestellwesen / Migros Anbindung"

    ''' <summary>Referenz auf die Klasse BelegStaffelrabatt</summary>
    Dim _Staffelrabatt As BelegStaffelrabatt

#End Region


End Class
