Imports System.Collections.ObjectModel

''' <summary>
''' One result entry: a result type plus the key it refers to. Both are fixed at construction.
''' </summary>
Public Class MdeBelegResult
    Private _type As MdeEnum.MdeResultTypEnum
    Private _key As String
    Public ReadOnly Property Type() As MdeEnum.MdeResultTypEnum
        Get
            Return _type
        End Get
    End Property
    Public ReadOnly Property Key() As String
        Get
            Return _key
        End Get
    End Property
    Public Sub New(ByVal type As MdeEnum.MdeResultTypEnum, ByVal key As String)
        _type = type
        _key = key
    End Sub
End Class
''' <summary>
''' Ordered list of results. Duplicate entries are allowed.
''' </summary>
Public Class MdeBelegResults
    Inherits Collection(Of MdeBelegResult)
    Public Sub New()
    End Sub
End Class
