' Defines serializable exceptions for this program. InternalOfficeLineException derives from
' OfficeLineException, and each of the other three classes derives from
' InternalOfficeLineException. Every constructor hands its arguments to a base constructor. The
' only added logic builds a message from a name or substitutes String.Empty for a missing message.
' The protected SerializationInfo constructors let the runtime rebuild each type when it is
' deserialized.
Imports Renlarex.OfficeLine.Shared
Imports System.Runtime.Serialization

<Serializable()> _
Public Class InternalOfficeLineException
    Inherits OfficeLineException

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal internalMessage As String)
        MyBase.New(internalMessage)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Used by the runtime's serialization to restore an exception's state. Marking a class
    ''' Serializable without this constructor would break deserialization of that type.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Carries a numeric error code along with the message, for callers that classify failures by
    ''' number.
    ''' </summary>
    Public Sub New(ByVal errorNumber As Integer, ByVal message As String)
        MyBase.New(errorNumber, message)
    End Sub


End Class

<Serializable()> _
Public Class ExecuteGarritixOfficeLineException
    Inherits InternalOfficeLineException

    Public Sub New()
        MyBase.New()
    End Sub


    Public Sub New(ByVal garritixName As String)
        ' A Nothing name concatenates as empty, giving "GARRITIX-Error ()".
        MyBase.New("GARRITIX-Error (" & garritixName & ")")
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Deserialization constructor for this subtype. Each Serializable subclass needs its own,
    ''' because constructors are not inherited.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class

<Serializable()> _
Public Class RueckmeldungGesamtOfficeLineException
    Inherits InternalOfficeLineException

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal errorNumber As Integer, ByVal message As String)
        MyBase.new(errorNumber, message)
    End Sub

    ''' <summary>
    ''' An error number alone is accepted. The message becomes String.Empty, so any readable text
    ''' must come from the number's handling in the base class.
    ''' </summary>
    Public Sub New(ByVal errorNumber As Integer)
        MyBase.new(errorNumber, String.Empty)
    End Sub

    ''' <summary>
    ''' A message-only overload with no error number, matching the base's single-string constructor.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.new(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.new(message, innerException)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.new(info, context)
    End Sub

End Class

<Serializable()> _
Public Class RueckmeldungOfficeLineException
    Inherits InternalOfficeLineException

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal errorNumber As Integer, ByVal message As String)
        MyBase.new(errorNumber, message)
    End Sub

    ''' <summary>
    ''' As in the summary exception above, passing only a number yields an empty message string.
    ''' </summary>
    Public Sub New(ByVal errorNumber As Integer)
        MyBase.new(errorNumber, String.Empty)
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.new(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.new(message, innerException)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.new(info, context)
    End Sub

End Class
