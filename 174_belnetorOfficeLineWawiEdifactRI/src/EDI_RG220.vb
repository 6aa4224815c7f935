' Holds one record of a text code with up to five text strings, a position number, an error number
' and text, and a bag of named user-defined fields. Clear resets the strings to String.Empty and
' the integers to 0, and swaps in a new user-defined collection so the instance can be reused.
' UserProperties builds its collection on first read, the default indexed property reads or writes
' entries by name, and vntUniversal raises an error for every function code.
Imports Renlarex.OfficeLine

Public Class EDI_RG220
    Private _mTextCode As String = String.Empty
    ''' <summary>
    ''' Text1 to Text5 are independent slots. Nothing here joins, trims or limits their length, and
    ''' an unused slot stays String.Empty.
    ''' </summary>
    Private _mText1 As String = String.Empty
    Private _mText2 As String = String.Empty
    Private _mText3 As String = String.Empty
    Private _mText4 As String = String.Empty

    Private _mText5 As String = String.Empty
    ''' <summary>
    ''' Integer position number, 0 when unset and not checked against any other record.
    ''' </summary>
    Private _mPosNR As Integer
    Private _mFehlernummer As Integer
    Private _mFehlertext As String = String.Empty
    ''' <summary>
    ''' Starts as Nothing until the UserProperties getter or Clear creates a collection.
    ''' </summary>
    Private _mcolUserProperties As Engine.UserDefinedFieldCollection
    ''' <summary>
    ''' A new collection is assigned instead of emptying the old one, so a copy already stored by
    ''' EDI_RG220col.Add keeps its user fields.
    ''' </summary>
    Public Sub Clear()
        _mTextCode = String.Empty
        _mText1 = String.Empty
        _mText2 = String.Empty
        _mText3 = String.Empty
        _mText4 = String.Empty
        _mText5 = String.Empty
        _mcolUserProperties = New Engine.UserDefinedFieldCollection
        _mPosNR = 0
        _mFehlernummer = 0
        _mFehlertext = String.Empty
    End Sub
    Public Property TextCode() As String
        Get
            Return _mTextCode
        End Get
        Set(ByVal value As String)
            _mTextCode = value
        End Set
    End Property
    Public Property Text1() As String
        Get
            Return _mText1
        End Get
        Set(ByVal value As String)
            _mText1 = value
        End Set
    End Property
    Public Property Text2() As String
        Get
            Return _mText2
        End Get
        Set(ByVal value As String)
            _mText2 = value
        End Set
    End Property
    Public Property Text3() As String
        Get
            Return _mText3
        End Get
        Set(ByVal value As String)
            _mText3 = value
        End Set
    End Property
    Public Property Text4() As String
        Get
            Return _mText4
        End Get
        Set(ByVal value As String)
            _mText4 = value
        End Set
    End Property
    Public Property Text5() As String
        Get
            Return _mText5
        End Get
        Set(ByVal value As String)
            _mText5 = value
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
    ''' Never returns Nothing. The setter keeps the given reference, so records can share one
    ''' collection.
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
            ' An unknown name gives DBNull.Value, not an error.
            Dim vnt As Object = System.DBNull.Value
            If UserProperties.Contains(name) Then
                Dim item As Engine.UserDefinedField = UserProperties(name)
                vnt = item.Value
            End If
            Return vnt

        End Get
        Set(ByVal value As Object)
            ' A write to a name not in the collection is silently dropped.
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
            ' The only branch, so each call raises run-time error 5 with the code in the message.
            Case Else
                 Err.Raise(5, "abaEDI2RIImport EDI_RG220 (vntUniversal)", "Nicht unterstützte Funktion " & LTrim(Str(vlngFunction)) & "!")
        End Select
     End Function
End Class
