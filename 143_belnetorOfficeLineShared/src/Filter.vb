' Describes one filter condition: a name, a comparison operand, the expression text to compare,
' the value type and an active flag. A filter joins a FilterCollection through Parent, and the
' collection files it under CollectionKey, which is a fresh GUID unless set beforehand, so filters
' with equal names can coexist. The Operand property accepts only a fixed set of comparison signs,
' while the full constructor writes the field directly and checks only that it is non-empty.
' Dispose only drops the Parent reference; it does not remove the filter from its collection.
#Region "Namespace Imports"

#End Region
Public Class Filter
    Implements IDisposable

#Region "Enum"
#End Region

#Region "Member"

    Private _collectionKey As String
    Private _parent As FilterCollection
    Private _active As Boolean
    Private _name As String
    Private _expression As String
    Private _operand As String

    Private _type As FilterTypeEnum

#End Region

#Region "Properties"

    ''' <summary>
    ''' The key is made once, on first read, and then returned from the field; changing it after the
    ''' filter is in a FilterCollection leaves the collection's lookup under the old key.
    ''' </summary>
    Public Property CollectionKey() As String
        Get
            If Not String.IsNullOrEmpty(_collectionKey) Then
                Return _collectionKey
            End If

            _collectionKey = Filter.GetCollectionKey(_name)

            Return _collectionKey
        End Get
        Set(ByVal value As String)
            _collectionKey = value
        End Set
    End Property

    Public Property Parent() As FilterCollection
        Get
            Return _parent
        End Get
        Set(ByVal value As FilterCollection)
            _parent = value
        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Return _active
        End Get
        Set(ByVal value As Boolean)
            _active = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property Expression() As String
        Get
            Return _expression
        End Get
        Set(ByVal value As String)
            _expression = value
        End Set
    End Property

    Public Property Operand() As String
        Get
            Return _operand
        End Get
        Set(ByVal value As String)
            ' The empty string is allowed, being the value init gives a new filter; anything
            ' outside the six comparison signs throws.
            Select Case value
                Case "", "=", "<>", "<", ">", "<=", ">="
                Case Else
                    Throw New NotSupportedException(String.Format("Operand '{0}' nicht unterstützt.", value))
            End Select

            _operand = value
        End Set
    End Property

    Public Property Type() As FilterTypeEnum
        Get
            Return _type
        End Get
        Set(ByVal value As FilterTypeEnum)
            _type = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Each alias below shares its number with a FilterType member, so Datum equals FilterTypeDate
    ''' and comparisons treat them as one value.
    ''' </summary>
    Public Enum FilterTypeEnum
        FilterTypeNone = 0
        FilterTypeInt = 2
        FilterTypeLng = 3
        FilterTypeCur = 6
        FilterTypeDate = 7
        FilterTypeString = 8
        ' names of 015
        Datum = FilterTypeDate
        [Decimal] = FilterTypeCur
        [Short] = FilterTypeInt
        [Integer] = FilterTypeLng
    End Enum

    Public Sub New()
        Me.init()
    End Sub
    Public Sub New(ByVal name As String, ByVal operand As String, ByVal expression As String, ByVal type As FilterTypeEnum, ByVal active As Boolean)

        ' Empty strings are refused here as well as Nothing, both with ArgumentNullException;
        ' expression may be Nothing.
        If String.IsNullOrEmpty(name) Then
            Throw New ArgumentNullException("Name")
        End If

        If String.IsNullOrEmpty(operand) Then
            Throw New ArgumentNullException("Operand")
        End If


        Me.init()

        _name = name
        _operand = operand
        _expression = expression
        _type = type
        _active = active

    End Sub

    Private Sub init()
        _active = False
        _expression = String.Empty
        _operand = String.Empty
        _type = FilterTypeEnum.FilterTypeNone
    End Sub


    ''' <summary>
    ''' The name is not used: each call returns a new GUID string, so keys are unique per call.
    ''' </summary>
    Public Shared Function GetCollectionKey(ByVal name As String) As String
        Return Guid.NewGuid().ToString()
    End Function


#Region "IDisposable"

    Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only a disposing call clears Parent; either way the flag is set, so a second Dispose
        ' does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                _parent = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic fügt diesen Code hinzu, um das Dispose-Muster korrekt zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(ByVal disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


#End Region
End Class
