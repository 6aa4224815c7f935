''' <summary>
''' Wraps a string whose absence is Nothing. HasValue is True only while Value is not Nothing, so an
''' empty string still counts as a value.
''' </summary>
Public Class NullableString


    Public Sub New()
        _value = Nothing
    End Sub

    Public Sub New(value As String)
        _value = Nothing
        Me.Value = value
    End Sub

    Public ReadOnly Property HasValue As Boolean
        Get
            Return Not (Value Is Nothing)
        End Get
    End Property

    Public Property Value As String
        Get
            Return _value
        End Get
        Set(value As String)
            _value = value
        End Set
    End Property

    Private _value As String

End Class
