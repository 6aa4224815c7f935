' Holds one record of a code with amounts, a percentage, a quantity with unit and kind, a rate
' with its own unit, a tax rate and a condition text. It also carries a position number, an error
' number and text, and a bag of named user-defined fields. Fields are filled through read-write
' properties, and Clear restores the starting values so an instance can be reused; Mengenart
' starts and resets to -1, while the other numerics use 0. UserProperties creates its collection
' on first read, the default indexed property reads or writes single entries by name, and
' vntUniversal raises an error for every function code.
Imports Renlarex.OfficeLine

Public Class EDI_RG210
    'ERF
    'IMA
    Private _mKey As String = String.Empty
    Private _mCode As String = String.Empty
    Private _mKalkulatiosstufe As Integer
    ''' <summary>
    ''' Prozentsatz, Betrag and Basisbetrag are stored independently. Nothing here computes Betrag
    ''' from Basisbetrag and Prozentsatz, so the three can disagree.
    ''' </summary>
    Private _mProzentsatz As Double
    Private _mBetrag As Double
    Private _mBeschreibung As String = String.Empty
    Private _mMenge As Double
    Private _mMengeneinheit As String = String.Empty
    ''' <summary>
    ''' -1 marks "not set" and is restored by Clear, unlike the 0 used by the other numeric fields.
    ''' </summary>
    Private _mMengenart As Short = -1
    Private _mBasisbetrag As Double
    'CUX
    Private _mRate As Double
    Private _mMengeneinheitRate As String = String.Empty
    Private _mMwStSatz As Double
    'PAI
    Private _mKonditionsart As String = String.Empty

    ''' <summary>
    ''' Integer position number, 0 when unset. Nothing in this class checks it against any other
    ''' record.
    ''' </summary>
    Private _mPosNR As Integer
    Private _mFehlernummer As Integer
    Private _mFehlertext As String = String.Empty
    ''' <summary>
    ''' Starts as Nothing and is created lazily by the UserProperties getter.
    ''' </summary>
    Private _mcolUserProperties As Engine.UserDefinedFieldCollection

    ''' <summary>
    ''' Replaces the user-defined collection with a new instance instead of emptying it. A copy made
    ''' earlier by EDI_RG210col.Add shares the old collection, so it keeps its entries when this
    ''' record is cleared and reused.
    ''' </summary>
    Public Sub Clear()

        _mKey = String.Empty
        _mCode = String.Empty
        _mKalkulatiosstufe = 0
        _mProzentsatz = 0
        _mBetrag = 0
        _mBeschreibung = String.Empty
        _mMenge = 0
        _mMengeneinheit = String.Empty
        _mMengenart = -1
        _mBasisbetrag = 0
        _mRate = 0
        _mMengeneinheitRate = String.Empty
        _mMwStSatz = 0
        _mKonditionsart = String.Empty
        _mcolUserProperties = New Engine.UserDefinedFieldCollection
        _mPosNR = 0
        _mFehlernummer = 0
        _mFehlertext = String.Empty
    End Sub
    Public Property Key() As String
        Get
            Return _mKey
        End Get
        Set(ByVal value As String)
            _mKey = value
        End Set
    End Property
    Public Property Code() As String
        Get
            Return _mCode
        End Get
        Set(ByVal value As String)
            _mCode = value
        End Set
    End Property
    Public Property Kalkulatiosstufe() As Integer
        Get
            Return _mKalkulatiosstufe
        End Get
        Set(ByVal value As Integer)
            _mKalkulatiosstufe = value
        End Set
    End Property
    Public Property Prozentsatz() As Double
        Get
            Return _mProzentsatz
        End Get
        Set(ByVal value As Double)
            _mProzentsatz = value
        End Set
    End Property
    Public Property Betrag() As Double
        Get
            Return _mBetrag
        End Get
        Set(ByVal value As Double)
            _mBetrag = value
        End Set
    End Property
    Public Property Beschreibung() As String
        Get
            Return _mBeschreibung
        End Get
        Set(ByVal value As String)
            _mBeschreibung = value
        End Set
    End Property
    Public Property Menge() As Double
        Get
            Return _mMenge
        End Get
        Set(ByVal value As Double)
            _mMenge = value
        End Set
    End Property
    Public Property Mengeneinheit() As String
        Get
            Return _mMengeneinheit
        End Get
        Set(ByVal value As String)
            _mMengeneinheit = value
        End Set
    End Property
    Public Property Mengenart() As Short
        Get
            Return _mMengenart
        End Get
        Set(ByVal value As Short)
            _mMengenart = value
        End Set
    End Property
    Public Property Basisbetrag() As Double
        Get
            Return _mBasisbetrag
        End Get
        Set(ByVal value As Double)
            _mBasisbetrag = value
        End Set
    End Property
    Public Property ediRate() As Double
        Get
            Return _mRate
        End Get
        Set(ByVal value As Double)
            _mRate = value
        End Set
    End Property
    Public Property MengeneinheitRate() As String
        Get
            Return _mMengeneinheitRate
        End Get
        Set(ByVal value As String)
            _mMengeneinheitRate = value
        End Set
    End Property
    Public Property MwStSatz() As Double
        Get
            Return _mMwStSatz
        End Get
        Set(ByVal value As Double)
            _mMwStSatz = value
        End Set
    End Property
    Public Property Konditionsart() As String
        Get
            Return _mKonditionsart
        End Get
        Set(ByVal value As String)
            _mKonditionsart = value
        End Set
    End Property
    Public Property PosNR() As Integer
        Get
            Return _mPosNR
        End Get
        Set(ByVal value As Integer)
            _mPosNR = value
        End Set
    End Property
    Public Property Fehlernummer() As Integer
        Get
            Return _mFehlernummer
        End Get
        Set(ByVal value As Integer)
            _mFehlernummer = value
        End Set
    End Property
    Public Property Fehlertext() As String
        Get
            Return _mFehlertext
        End Get
        Set(ByVal value As String)
            _mFehlertext = value
        End Set
    End Property
    ''' <summary>
    ''' Never returns Nothing, because the first read creates an empty collection. The setter stores
    ''' the given reference as it is, so two records can end up sharing one collection.
    ''' </summary>
    Public Property UserProperties() As Engine.UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then _mcolUserProperties = New Engine.UserDefinedFieldCollection
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Engine.UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property
    '''<summary>
    ''' Returns If it exist the Userdefinedproperty of name
    ''' </summary>
    ''' <param name="name"></param>
    ''' <value>Value which should be setting</value>
    ''' <returns></returns>
    Public Default Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' An unknown name returns DBNull.Value rather than raising an error.
            Dim vnt As Object = System.DBNull.Value
            If UserProperties.Contains(name) Then
                Dim item As Engine.UserDefinedField = UserProperties(name)
                vnt = item.Value
            End If
            Return vnt

        End Get
        Set(ByVal value As Object)
            ' Assigning to a name that is not in the collection is ignored: no entry is created
            ' and no error is raised.
            If UserProperties.Contains(name) Then
                Dim item As Engine.UserDefinedField = UserProperties(name)
                item.Value = value
            End If
        End Set
    End Property

    '* Universelle Methode zur Bereitstellung erweiterter Funktionen
    '* ohne Eingriff in das Klassenmodell.
    '* Rückgabewerte je nach Zweck als Variant oder Object typisieren!
    Public Function vntUniversal(ByVal vlngFunction As Integer, ByRef rvntParams() As Object) As Object
        '** Immer mit Error-Handler arbeiten und ggf. selbst auf Fehlerfälle reagieren!
        Select Case vlngFunction
            ' This is the only branch, so every function code raises run-time error 5, and
            ' rvntParams is never read.
            Case Else
                 ' Str(12) gives " 12", LTrim drops the space, and the message ends in "Funktion
                 ' 12!".
                 Err.Raise(5, "abaEDI2RIImport EDI_RG210 (vntUniversal)", "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")
        End Select
     End Function
End Class
