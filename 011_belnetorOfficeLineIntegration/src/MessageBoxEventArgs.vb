' Carries a message-box request from the code that raises an event to the handler that shows it.
' Message, buttons, icon and a data object are fixed at construction. Result is the only writable
' member, and it is how the handler passes the user's choice back to the raiser.
Imports System

Public Class MessageBoxEventArgs
    Inherits EventArgs

    Private _message As String
    Private _buttons As MessageBoxButtonsEnum
    ''' <summary>
    ''' Untyped payload stored as given, which may be Nothing.
    ''' </summary>
    Private _data As Object

    Private _result As MessageBoxResultEnum
    Private _icon As MessageBoxIconsEnum

    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

    Public ReadOnly Property Buttons As MessageBoxButtonsEnum
        Get
            Return _buttons
        End Get
    End Property

    Public ReadOnly Property Icon As MessageBoxIconsEnum
        Get
            Return _icon
        End Get
    End Property

    Public ReadOnly Property Data As Object
        Get
            Return _data
        End Get
    End Property

    ''' <summary>
    ''' Handlers receive this same instance, so a value set here is visible to the raiser once the
    ''' event returns.
    ''' </summary>
    Public Property Result As MessageBoxResultEnum
        Get
            Return _result
        End Get
        Set(value As MessageBoxResultEnum)
            _result = value
        End Set
    End Property

    ''' <summary>
    ''' No argument is checked; message and data may be Nothing.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal buttons As MessageBoxButtonsEnum, ByVal icon As MessageBoxIconsEnum, ByVal data As Object)
        _message = message
        _data = data
        _buttons = buttons
        _icon = icon
        ' Result starts as None until a handler sets it.
        _result = MessageBoxResultEnum.None
    End Sub

    Public Overrides Function ToString() As String

        ' Only non-empty string data is returned; any other data gives an empty string.
        If TypeOf _data Is String AndAlso Not String.IsNullOrEmpty(CStr(_data)) Then
            Return CStr(_data)
        End If

        Return String.Empty
    End Function

End Class
