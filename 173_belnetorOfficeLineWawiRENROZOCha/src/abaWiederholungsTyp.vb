''' <summary>
''' Holds one repetition type string that doubles as its collection key; setting CollectionKey goes
''' through the WiederholungsTyp setter. A change marks the item dirty only when the new value
''' differs, and VB string comparison treats Nothing and "" as equal. Dirty can be reset by the
''' caller.
''' </summary>
Public Class abaWiederholungsTyp
    Private Const _modulname As String = "abaWiederholungsTyp"
    Private _wiederholungsTyp As String
    Private _dirty As Boolean

    Public Sub New()

    End Sub

    Public Property WiederholungsTyp() As String
        Get
            Return _wiederholungsTyp
        End Get
        Set(ByVal value As String)
            If value <> _wiederholungsTyp Then
                _wiederholungsTyp = value
                _dirty = True
            End If
        End Set
    End Property

    Public Property CollectionKey() As String
        Get
            Return _wiederholungsTyp
        End Get
        Set(ByVal value As String)
            WiederholungsTyp = value
        End Set
    End Property

    Public Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal value As Boolean)
            _dirty = value
        End Set
    End Property

End Class
