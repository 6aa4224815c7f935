' Models one record as a mutable set of string fields, an integer error number with its text, a
' Short counter and a lazily created collection of user-defined fields. Callers fill the record
' through the property setters and read it back through the getters. Clear returns every member to
' its empty state, so one instance can be reused for the next record. User-defined fields can be
' reached as a whole collection through UserProperties, or one at a time by name through the
' default indexed property. That indexed property reads and writes values only for fields already
' present in the collection.
Option Strict Off
Option Explicit On
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' The ComVisible(False) attribute keeps this class hidden from COM clients, even when the assembly
''' as a whole is visible to COM.
''' </summary>
<System.Runtime.InteropServices.ComVisible(FALSE)> Public Class EDI_SR120

    ''' <summary>
    ''' Each string field starts as String.Empty, so a fresh instance returns empty strings rather
    ''' than Nothing. The setters store whatever they receive, including Nothing, without trimming
    ''' or checking length.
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
    ''' Error number and text are plain storage. Within this class only their setters and Clear
    ''' change them, and Clear restores 0 with an empty text.
    ''' </summary>
    Private _mFehlernummer As Integer
    Private _mFehlerText As String = String.Empty

    ''' <summary>
    ''' Short counter with a range of -32768 to 32767. The setter stores the value unchanged, so any
    ''' tighter limit must be enforced by the caller.
    ''' </summary>
    Private _mBelegezaehler As Short

    ''' <summary>
    ''' Starts as Nothing and is created either on first access through UserProperties or by Clear.
    ''' Code inside the class reaches it through the property so that it is never used while still
    ''' Nothing.
    ''' </summary>
    Private _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Resets the instance for reuse: strings become String.Empty, the error number and counter
    ''' become 0, and the user-defined field collection is replaced.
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

        _mBelegezaehler = 0

        ' A new collection is assigned rather than the old one being emptied. Any other object
        ' still holding the previous collection, such as a copy made by EDI_SR120col.Add,
        ' therefore keeps its fields and values.
        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub


    ''' <summary>
    ''' Pass-through over _mBelegezaehler, which Clear sets back to 0.
    ''' </summary>
    Public Property Belegezaehler() As Short
        Get
            Belegezaehler = _mBelegezaehler
        End Get
        Set(ByVal Value As Short)
            _mBelegezaehler = Value
        End Set
    End Property
    ''' <summary>
    ''' This and the following string properties pass straight through to their backing fields, with
    ''' no validation, trimming or change notification. A value read back is exactly the reference
    ''' last stored.
    ''' </summary>
    Public Property ADR_CODE() As String
        Get
            ADR_CODE = _mADR_CODE
        End Get
        Set(ByVal Value As String)
            _mADR_CODE = Value
        End Set
    End Property
    Public Property ILN() As String
        Get
            ILN = _mILN
        End Get
        Set(ByVal Value As String)
            _mILN = Value
        End Set
    End Property
    Public Property DUNS_CODE() As String
        Get
            DUNS_CODE = _mDUNS_CODE
        End Get
        Set(ByVal Value As String)
            _mDUNS_CODE = Value
        End Set
    End Property
    Public Property INTERNE_KD_ID() As String
        Get
            INTERNE_KD_ID = _mINTERNE_KD_ID
        End Get
        Set(ByVal Value As String)
            _mINTERNE_KD_ID = Value
        End Set
    End Property
    Public Property INTERNE_LF_ID() As String
        Get
            INTERNE_LF_ID = _mINTERNE_LF_ID
        End Get
        Set(ByVal Value As String)
            _mINTERNE_LF_ID = Value
        End Set
    End Property
    Public Property UID_NUMMER() As String
        Get
            UID_NUMMER = _mUID_NUMMER
        End Get
        Set(ByVal Value As String)
            _mUID_NUMMER = Value
        End Set
    End Property
    Public Property NAME_1() As String
        Get
            NAME_1 = _mNAME_1
        End Get
        Set(ByVal Value As String)
            _mNAME_1 = Value
        End Set
    End Property
    Public Property NAME_2() As String
        Get
            NAME_2 = _mNAME_2
        End Get
        Set(ByVal Value As String)
            _mNAME_2 = Value
        End Set
    End Property
    Public Property NAME_3() As String
        Get
            NAME_3 = _mNAME_3
        End Get
        Set(ByVal Value As String)
            _mNAME_3 = Value
        End Set
    End Property
    Public Property STR_1() As String
        Get
            STR_1 = _mSTR_1
        End Get
        Set(ByVal Value As String)
            _mSTR_1 = Value
        End Set
    End Property
    Public Property STR_2() As String
        Get
            STR_2 = _mSTR_2
        End Get
        Set(ByVal Value As String)
            _mSTR_2 = Value
        End Set
    End Property
    Public Property STR_3() As String
        Get
            STR_3 = _mSTR_3
        End Get
        Set(ByVal Value As String)
            _mSTR_3 = Value
        End Set
    End Property
    Public Property ORT() As String
        Get
            ORT = _mORT
        End Get
        Set(ByVal Value As String)
            _mORT = Value
        End Set
    End Property
    Public Property REGION() As String
        Get
            REGION = _mREGION
        End Get
        Set(ByVal Value As String)
            _mREGION = Value
        End Set
    End Property
    Public Property PLZ() As String
        Get
            PLZ = _mPLZ
        End Get
        Set(ByVal Value As String)
            _mPLZ = Value
        End Set
    End Property
    Public Property LAND() As String
        Get
            LAND = _mLAND
        End Get
        Set(ByVal Value As String)
            _mLAND = Value
        End Set
    End Property
    Public Property ABTEILUNG() As String
        Get
            ABTEILUNG = _mABTEILUNG
        End Get
        Set(ByVal Value As String)
            _mABTEILUNG = Value
        End Set
    End Property
    Public Property BEARBEITER() As String
        Get
            BEARBEITER = _mBEARBEITER
        End Get
        Set(ByVal Value As String)
            _mBEARBEITER = Value
        End Set
    End Property
    Public Property BEAR_TELEFON() As String
        Get
            BEAR_TELEFON = _mBEAR_TELEFON
        End Get
        Set(ByVal Value As String)
            _mBEAR_TELEFON = Value
        End Set
    End Property
    Public Property BEAR_FAX() As String
        Get
            BEAR_FAX = _mBEAR_FAX
        End Get
        Set(ByVal Value As String)
            _mBEAR_FAX = Value
        End Set
    End Property
    Public Property BEAR_EMAIL() As String
        Get
            BEAR_EMAIL = _mBEAR_EMAIL
        End Get
        Set(ByVal Value As String)
            _mBEAR_EMAIL = Value
        End Set
    End Property
    Public Property BEAR_X400() As String
        Get
            BEAR_X400 = _mBEAR_X400
        End Get
        Set(ByVal Value As String)
            _mBEAR_X400 = Value
        End Set
    End Property
    Public Property ZUS_PARTNER_ID() As String
        Get
            ZUS_PARTNER_ID = _mZUS_PARTNER_ID
        End Get
        Set(ByVal Value As String)
            _mZUS_PARTNER_ID = Value
        End Set
    End Property
    Public Property ABLADESTELLE() As String
        Get
            ABLADESTELLE = _mABLADESTELLE
        End Get
        Set(ByVal Value As String)
            _mABLADESTELLE = Value
        End Set
    End Property
    Public Property WERK() As String
        Get
            WERK = _mWERK
        End Get
        Set(ByVal Value As String)
            _mWERK = Value
        End Set
    End Property
    Public Property KONTO_NR() As String
        Get
            KONTO_NR = _mKONTO_NR
        End Get
        Set(ByVal Value As String)
            _mKONTO_NR = Value
        End Set
    End Property
    Public Property BLZ() As String
        Get
            BLZ = _mBLZ
        End Get
        Set(ByVal Value As String)
            _mBLZ = Value
        End Set
    End Property
    Public Property BEARB_FUNKTION() As String
        Get
            BEARB_FUNKTION = _mBEARB_FUNKTION
        End Get
        Set(ByVal Value As String)
            _mBEARB_FUNKTION = Value
        End Set
    End Property
    Public Property BEARB_TELEX() As String
        Get
            BEARB_TELEX = _mBEARB_TELEX
        End Get
        Set(ByVal Value As String)
            _mBEARB_TELEX = Value
        End Set
    End Property
    Public Property BANK_NAME() As String
        Get
            BANK_NAME = _mBANK_NAME
        End Get
        Set(ByVal Value As String)
            _mBANK_NAME = Value
        End Set
    End Property
    Public Property BANK_ORT() As String
        Get
            BANK_ORT = _mBANK_ORT
        End Get
        Set(ByVal Value As String)
            _mBANK_ORT = Value
        End Set
    End Property
    Public Property KONTOINHABER() As String
        Get
            KONTOINHABER = _mKONTOINHABER
        End Get
        Set(ByVal Value As String)
            _mKONTOINHABER = Value
        End Set
    End Property
    Public Property PARTY_QUALIF() As String
        Get
            PARTY_QUALIF = _mPARTY_QUALIF
        End Get
        Set(ByVal Value As String)
            _mPARTY_QUALIF = Value
        End Set
    End Property
    Public Property FISKAL_NUMMER() As String
        Get
            FISKAL_NUMMER = _mFISKAL_NUMMER
        End Get
        Set(ByVal Value As String)
            _mFISKAL_NUMMER = Value
        End Set
    End Property
    Public Property ELBELORKonto() As String
        Get
            ELBELORKonto = _mELBELORKonto
        End Get
        Set(ByVal Value As String)
            _mELBELORKonto = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds whatever error number the caller assigns; a new or cleared instance reports 0.
    ''' </summary>
    Public Property Fehlernummer() As Integer
        Get
            Fehlernummer = _mFehlernummer
        End Get
        Set(ByVal Value As Integer)
            _mFehlernummer = Value
        End Set
    End Property
    Public Property FehlerText() As String
        Get
            FehlerText = _mFehlerText
        End Get
        Set(ByVal Value As String)
            _mFehlerText = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the field collection, first creating an empty one if none exists, so this getter
    ''' never returns Nothing.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New UserDefinedFieldCollection
            End If
            UserProperties = _mcolUserProperties
        End Get
        Set(ByVal Value As UserDefinedFieldCollection)
            ' Assigning Nothing is allowed, and the next read through the getter then creates a
            ' fresh empty collection. The assigned collection is stored by reference, not copied,
            ' so changes made through either holder are visible to both.
            _mcolUserProperties = Nothing
            _mcolUserProperties = Value
        End Set
    End Property
    ''' <summary>
    ''' Default indexed property, so rec("Name") reads or writes one user-defined field by name.
    ''' Example: on a fresh instance, rec("X") makes UserProperties create an empty collection;
    ''' Contains then returns False and the read yields DBNull.Value.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim result As Object

            ' DBNull.Value, not Nothing, marks an absent field, so callers should test with
            ' IsDBNull or compare against DBNull.Value.
            result = DBNull.Value
            ' Contains is checked before Item, so a missing name yields DBNull.Value here instead
            ' of reaching Item with an unknown key.
            If UserProperties.Contains(name) Then
                Dim xField1 As UserDefinedField

                xField1 = UserProperties.Item(name)
                result = xField1.Value
            End If
            UserDefinedProperty = result
        End Get
        Set(ByVal value As Object)
            ' Writing to a name that is not in the collection does nothing: no field is added and
            ' no error is raised. A field must therefore be added to UserProperties before it can
            ' be set this way.
            If UserProperties.Contains(name) Then
                Dim xField1 As UserDefinedField

                xField1 = UserProperties.Item(name)
                ' The value goes into the field object held by the collection, so every record
                ' sharing this collection sees the change.
                xField1.Value = value
            End If
        End Set
    End Property
End Class
