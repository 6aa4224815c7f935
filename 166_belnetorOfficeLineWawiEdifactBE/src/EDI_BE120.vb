' Holds one EDI_BE120 record as a flat set of string fields plus an integer Fehlernummer, a
' FehlerText and a collection of user-defined fields, together with a list type for such records.
' Each value is read and written through a plain get/set property. Clear puts every field back to
' its starting state and gives the record a fresh field collection. The default indexer reads and
' writes user-defined field values by name through UserProperties, which creates the collection on
' first use. EDI_BE120col.Add stores a new record built from the caller's one, so the list keeps
' its own instance, but the collection reference is handed on and stays shared.
Imports System.Collections.Generic
Imports Renlarex.OfficeLine.Engine
Imports System.Runtime.InteropServices

''' <summary>
''' ComVisible(False) keeps the type hidden from COM clients even when the rest of the assembly is
''' exposed. A new instance has no user-defined field collection until UserProperties is first read
''' or Clear runs.
''' </summary>
<ComVisible(False)> Public Class EDI_BE120
    ''' <summary>
    ''' Each string field starts as String.Empty, so a fresh record reads as empty strings rather
    ''' than Nothing. Clear writes the same values back, so a field added here needs a matching line
    ''' in Clear and in EDI_BE120col.Add.
    ''' </summary>
    Private _mADR_CODE As String = String.Empty
    Private _mILN As String = String.Empty
    Private _mDUNS_CODE As String = String.Empty
    Private _mINTERNE_KD_ID As String = String.Empty
    Private _mINTERNE_LF_ID As String = String.Empty
    Private _mUID_NUMMER As String = String.Empty

    Private _mNAME_1 As String = String.Empty
    Private _mNAME_2 As String = String.Empty
    Private _mNAME_3 As String = String.Empty

    Private _mSTR_1 As String = String.Empty
    Private _mSTR_2 As String = String.Empty
    Private _mSTR_3 As String = String.Empty
    Private _mORT As String = String.Empty
    Private _mREGION As String = String.Empty
    Private _mPLZ As String = String.Empty
    Private _mLAND As String = String.Empty

    Private _mABTEILUNG As String = String.Empty
    Private _mBEARBEITER As String = String.Empty
    Private _mBEAR_TELEFON As String = String.Empty
    Private _mBEAR_FAX As String = String.Empty
    Private _mBEAR_EMAIL As String = String.Empty
    Private _mBEAR_X400 As String = String.Empty
    Private _mZUS_PARTNER_ID As String = String.Empty

    Private _mABLADESTELLE As String = String.Empty
    Private _mWERK As String = String.Empty

    Private _mKONTO_NR As String = String.Empty
    Private _mBLZ As String = String.Empty
    Private _mBEARB_FUNKTION As String = String.Empty
    Private _mBEARB_TELEX As String = String.Empty
    Private _mBANK_NAME As String = String.Empty
    Private _mBANK_ORT As String = String.Empty
    Private _mKONTOINHABER As String = String.Empty

    Private _mPARTY_QUALIF As String = String.Empty
    Private _mFISKAL_NUMMER As String = String.Empty

    Private _mELBELORKonto As String = String.Empty

    ''' <summary>
    ''' Integer defaulting to 0, and Clear sets it back to 0, so 0 is what a fresh or cleared record
    ''' reports.
    ''' </summary>
    Private _mFehlernummer As Integer
    Private _mFehlerText As String = String.Empty

    ''' <summary>
    ''' Left as Nothing by the constructor; the class reaches it through the UserProperties getter,
    ''' which fills it on demand, so reading the field directly may give Nothing.
    ''' </summary>
    Private _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Returns the record to the state of a new instance, except that the field collection is a
    ''' newly constructed one instead of Nothing. This lets one instance be reused for several
    ''' records by calling Clear between them.
    ''' </summary>
    Public Sub Clear()
        _mADR_CODE = String.Empty
        _mILN = String.Empty
        _mDUNS_CODE = String.Empty
        _mINTERNE_KD_ID = String.Empty
        _mINTERNE_LF_ID = String.Empty
        _mUID_NUMMER = String.Empty

        _mNAME_1 = String.Empty
        _mNAME_2 = String.Empty
        _mNAME_3 = String.Empty

        _mSTR_1 = String.Empty
        _mSTR_2 = String.Empty
        _mSTR_3 = String.Empty
        _mORT = String.Empty
        _mREGION = String.Empty
        _mPLZ = String.Empty
        _mLAND = String.Empty

        _mABTEILUNG = String.Empty
        _mBEARBEITER = String.Empty
        _mBEAR_TELEFON = String.Empty
        _mBEAR_FAX = String.Empty
        _mBEAR_EMAIL = String.Empty
        _mBEAR_X400 = String.Empty
        _mZUS_PARTNER_ID = String.Empty


        _mABLADESTELLE = String.Empty
        _mWERK = String.Empty

        _mKONTO_NR = String.Empty
        _mBLZ = String.Empty
        _mBEARB_FUNKTION = String.Empty
        _mBEARB_TELEX = String.Empty
        _mBANK_NAME = String.Empty
        _mBANK_ORT = String.Empty
        _mKONTOINHABER = String.Empty

        _mPARTY_QUALIF = String.Empty
        _mFISKAL_NUMMER = String.Empty

        _mELBELORKonto = String.Empty

        _mFehlernummer = 0
        _mFehlerText = String.Empty

        ' A new collection replaces the old one instead of emptying it. A list entry that received
        ' the old collection through EDI_BE120col.Add therefore keeps its fields after this record
        ' is cleared.
        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub

    ''' <summary>
    ''' Like every scalar property of this class, this is a plain pass-through with no trimming,
    ''' length check or validation. Nothing is stored as given, which overrides the String.Empty
    ''' default.
    ''' </summary>
    Public Property ADR_CODE() As String
        Get
            Return _mADR_CODE
        End Get
        Set(ByVal Value As String)
            _mADR_CODE = Value
        End Set
    End Property

    Public Property ILN() As String
        Get
            Return _mILN
        End Get
        Set(ByVal Value As String)
            _mILN = Value
        End Set
    End Property

    Public Property DUNS_CODE() As String
        Get
            Return _mDUNS_CODE
        End Get
        Set(ByVal Value As String)
            _mDUNS_CODE = Value
        End Set
    End Property

    Public Property INTERNE_KD_ID() As String
        Get
            Return _mINTERNE_KD_ID
        End Get
        Set(ByVal Value As String)
            _mINTERNE_KD_ID = Value
        End Set
    End Property

    Public Property INTERNE_LF_ID() As String
        Get
            Return _mINTERNE_LF_ID
        End Get
        Set(ByVal Value As String)
            _mINTERNE_LF_ID = Value
        End Set
    End Property

    Public Property UID_NUMMER() As String
        Get
            Return _mUID_NUMMER
        End Get
        Set(ByVal Value As String)
            _mUID_NUMMER = Value
        End Set
    End Property

    Public Property NAME_1() As String
        Get
            Return _mNAME_1
        End Get
        Set(ByVal Value As String)
            _mNAME_1 = Value
        End Set
    End Property

    Public Property NAME_2() As String
        Get
            Return _mNAME_2
        End Get
        Set(ByVal Value As String)
            _mNAME_2 = Value
        End Set
    End Property

    Public Property NAME_3() As String
        Get
            Return _mNAME_3
        End Get
        Set(ByVal Value As String)
            _mNAME_3 = Value
        End Set
    End Property

    Public Property STR_1() As String
        Get
            Return _mSTR_1
        End Get
        Set(ByVal Value As String)
            _mSTR_1 = Value
        End Set
    End Property

    Public Property STR_2() As String
        Get
            Return _mSTR_2
        End Get
        Set(ByVal Value As String)
            _mSTR_2 = Value
        End Set
    End Property

    Public Property STR_3() As String
        Get
            Return _mSTR_3
        End Get
        Set(ByVal Value As String)
            _mSTR_3 = Value
        End Set
    End Property

    Public Property ORT() As String
        Get
            Return _mORT
        End Get
        Set(ByVal Value As String)
            _mORT = Value
        End Set
    End Property

    Public Property REGION() As String
        Get
            Return _mREGION
        End Get
        Set(ByVal Value As String)
            _mREGION = Value
        End Set
    End Property

    Public Property PLZ() As String
        Get
            Return _mPLZ
        End Get
        Set(ByVal Value As String)
            _mPLZ = Value
        End Set
    End Property

    Public Property LAND() As String
        Get
            Return _mLAND
        End Get
        Set(ByVal Value As String)
            _mLAND = Value
        End Set
    End Property

    Public Property ABTEILUNG() As String
        Get
            Return _mABTEILUNG
        End Get
        Set(ByVal Value As String)
            _mABTEILUNG = Value
        End Set
    End Property

    Public Property BEARBEITER() As String
        Get
            Return _mBEARBEITER
        End Get
        Set(ByVal Value As String)
            _mBEARBEITER = Value
        End Set
    End Property

    Public Property BEAR_TELEFON() As String
        Get
            Return _mBEAR_TELEFON
        End Get
        Set(ByVal Value As String)
            _mBEAR_TELEFON = Value
        End Set
    End Property

    Public Property BEAR_FAX() As String
        Get
            Return _mBEAR_FAX
        End Get
        Set(ByVal Value As String)
            _mBEAR_FAX = Value
        End Set
    End Property

    Public Property BEAR_EMAIL() As String
        Get
            Return _mBEAR_EMAIL
        End Get
        Set(ByVal Value As String)
            _mBEAR_EMAIL = Value
        End Set
    End Property

    Public Property BEAR_X400() As String
        Get
            Return _mBEAR_X400
        End Get
        Set(ByVal Value As String)
            _mBEAR_X400 = Value
        End Set
    End Property

    Public Property ZUS_PARTNER_ID() As String
        Get
            Return _mZUS_PARTNER_ID
        End Get
        Set(ByVal Value As String)
            _mZUS_PARTNER_ID = Value
        End Set
    End Property

    Public Property ABLADESTELLE() As String
        Get
            Return _mABLADESTELLE
        End Get
        Set(ByVal Value As String)
            _mABLADESTELLE = Value
        End Set
    End Property

    Public Property WERK() As String
        Get
            Return _mWERK
        End Get
        Set(ByVal Value As String)
            _mWERK = Value
        End Set
    End Property

    Public Property KONTO_NR() As String
        Get
            Return _mKONTO_NR
        End Get
        Set(ByVal Value As String)
            _mKONTO_NR = Value
        End Set
    End Property

    Public Property BLZ() As String
        Get
            Return _mBLZ
        End Get
        Set(ByVal Value As String)
            _mBLZ = Value
        End Set
    End Property

    Public Property BEARB_FUNKTION() As String
        Get
            Return _mBEARB_FUNKTION
        End Get
        Set(ByVal Value As String)
            _mBEARB_FUNKTION = Value
        End Set
    End Property

    Public Property BEARB_TELEX() As String
        Get
            Return _mBEARB_TELEX
        End Get
        Set(ByVal Value As String)
            _mBEARB_TELEX = Value
        End Set
    End Property

    Public Property BANK_NAME() As String
        Get
            Return _mBANK_NAME
        End Get
        Set(ByVal Value As String)
            _mBANK_NAME = Value
        End Set
    End Property

    Public Property BANK_ORT() As String
        Get
            Return _mBANK_ORT
        End Get
        Set(ByVal Value As String)
            _mBANK_ORT = Value
        End Set
    End Property

    Public Property KONTOINHABER() As String
        Get
            Return _mKONTOINHABER
        End Get
        Set(ByVal Value As String)
            _mKONTOINHABER = Value
        End Set
    End Property

    Public Property PARTY_QUALIF() As String
        Get
            Return _mPARTY_QUALIF
        End Get
        Set(ByVal Value As String)
            _mPARTY_QUALIF = Value
        End Set
    End Property

    Public Property FISKAL_NUMMER() As String
        Get
            Return _mFISKAL_NUMMER
        End Get
        Set(ByVal Value As String)
            _mFISKAL_NUMMER = Value
        End Set
    End Property

    Public Property ELBELORKonto() As String
        Get
            Return _mELBELORKonto
        End Get
        Set(ByVal Value As String)
            _mELBELORKonto = Value
        End Set
    End Property

    Public Property Fehlernummer() As Integer
        Get
            Return _mFehlernummer
        End Get
        Set(ByVal Value As Integer)
            _mFehlernummer = Value
        End Set
    End Property

    Public Property FehlerText() As String
        Get
            Return _mFehlerText
        End Get
        Set(ByVal Value As String)
            _mFehlerText = Value
        End Set
    End Property

    ''' <summary>
    ''' Never returns Nothing: if the field is empty, it first creates and keeps a new collection,
    ''' so the default indexer and EDI_BE120col.Add can use the result directly.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then _mcolUserProperties = New UserDefinedFieldCollection
            Return _mcolUserProperties
        End Get
        Set(ByVal Value As UserDefinedFieldCollection)
            ' Stores the caller's reference rather than a copy, so the record and the caller share
            ' one collection object. Assigning Nothing is allowed, and the next Get then creates a
            ' fresh collection.
            _mcolUserProperties = Nothing
            _mcolUserProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Default property, so record("name") reads or writes a user-defined field value by name. Both
    ''' accessors go through UserProperties, which creates the collection if needed.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' DBNull.Value, not Nothing, is returned for a name the collection does not report as
            ' present; for example, record("unknown") yields DBNull.Value. This lets callers tell
            ' a missing field apart from a field whose stored value is Nothing.
            Dim udp As Object = DBNull.Value
            If Me.UserProperties.Contains(name) Then
                Dim f As UserDefinedField = Me.UserProperties(name)
                udp = f.Value
            End If
            Return udp
        End Get
        Set(ByVal Value As Object)
            ' Writes only to fields the collection already holds, and an unknown name is silently
            ' dropped. For example, record("X") = 5 with no prior field X leaves the collection
            ' unchanged, and a later read still returns DBNull.Value.
            If Me.UserProperties.Contains(name) Then
                Dim f As UserDefinedField = Me.UserProperties(name)
                f.Value = Value
            End If
        End Set
    End Property

    Public Sub New()
    End Sub

End Class

''' <summary>
''' A List(Of EDI_BE120) whose Add stores a copy of the record passed in. One scratch instance can
''' therefore be filled, added, cleared and refilled without changing entries already in the list.
''' </summary>
<ComVisible(False)> Public Class EDI_BE120col
    Inherits List(Of EDI_BE120)

    ''' <summary>
    ''' This hides List.Add rather than overriding it, since that method is not overridable. Only
    ''' calls made through an EDI_BE120col reference copy the record; a call through a List(Of
    ''' EDI_BE120) variable, or Insert, AddRange or the indexer setter, stores the caller's own
    ''' instance. A bestx of Nothing throws NullReferenceException on the first property read, and
    ''' nothing is added.
    ''' </summary>
    Public Overloads Sub Add(ByRef bestx As EDI_BE120)
        Dim B As EDI_BE120 = New EDI_BE120

        B.ABLADESTELLE = bestx.ABLADESTELLE
        B.ABTEILUNG = bestx.ABTEILUNG
        B.ADR_CODE = bestx.ADR_CODE
        B.BANK_NAME = bestx.BANK_NAME
        B.BANK_ORT = bestx.BANK_ORT
        B.BEAR_EMAIL = bestx.BEAR_EMAIL
        B.BEAR_FAX = bestx.BEAR_FAX
        B.BEAR_TELEFON = bestx.BEAR_TELEFON
        B.BEAR_X400 = bestx.BEAR_X400
        B.BEARB_FUNKTION = bestx.BEARB_FUNKTION
        B.BEARB_TELEX = bestx.BEARB_TELEX
        B.BEARBEITER = bestx.BEARBEITER
        B.BLZ = bestx.BLZ
        B.DUNS_CODE = bestx.DUNS_CODE
        B.FISKAL_NUMMER = bestx.FISKAL_NUMMER
        B.ILN = bestx.ILN
        B.INTERNE_KD_ID = bestx.INTERNE_KD_ID
        B.INTERNE_LF_ID = bestx.INTERNE_LF_ID
        B.KONTO_NR = bestx.KONTO_NR
        B.KONTOINHABER = bestx.KONTOINHABER
        B.LAND = bestx.LAND
        B.NAME_1 = bestx.NAME_1
        B.NAME_2 = bestx.NAME_2
        B.NAME_3 = bestx.NAME_3
        B.ORT = bestx.ORT
        B.PARTY_QUALIF = bestx.PARTY_QUALIF
        B.PLZ = bestx.PLZ
        B.REGION = bestx.REGION
        B.STR_1 = bestx.STR_1
        B.STR_2 = bestx.STR_2
        B.STR_3 = bestx.STR_3
        B.UID_NUMMER = bestx.UID_NUMMER
        B.WERK = bestx.WERK
        B.ZUS_PARTNER_ID = bestx.ZUS_PARTNER_ID
        ' Only the collection reference is copied, so B and bestx share one
        ' UserDefinedFieldCollection. Fields added to or removed from it through either record
        ' affect both, until one side calls Clear or assigns UserProperties. If bestx had no
        ' collection yet, reading its getter here creates one, which both records then hold.
        B.UserProperties = bestx.UserProperties
        B.ELBELORKonto = bestx.ELBELORKonto
        B.Fehlernummer = bestx.Fehlernummer
        B.FehlerText = bestx.FehlerText

        ' The list holds B, never bestx, so later changes to bestx's scalar properties do not
        ' reach this entry.
        MyBase.Add(B)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

End Class
