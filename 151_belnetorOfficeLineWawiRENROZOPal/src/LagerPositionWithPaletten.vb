' Extends LagerPositionWithArtikel with a lazily created collection of pallet keys, each pairing a
' Versandeinheit string with a year. Keys are looked up by their text form, so the same pair is
' stored only once.
Imports System.Collections.ObjectModel
Imports belnetor.OfficeLine.Integration

Public Class LagerPositionWithPaletten
    Inherits LagerPositionWithArtikel

    Private _palettenKeys As PalettenKeys = Nothing

    Public ReadOnly Property PalettenKeys() As PalettenKeys
        Get
            ' Created on first access, so the property never returns Nothing.
            If _palettenKeys Is Nothing Then _palettenKeys = New PalettenKeys
            Return _palettenKeys
        End Get
    End Property

End Class

Public Class PaletteKey

    Sub New(Versandeinheit As String, Belegjahr As Short)
        _versandeinheit = Versandeinheit
        _belegJahr = Belegjahr
    End Sub

    Private _versandeinheit As String
    Private _belegJahr As Int16

    Public Overrides Function ToString() As String
        ' This text is the collection key, e.g. "A1:7" for Versandeinheit "A1" and year 7.
        Return $"{Versandeinheit}:{BelegJahr}"
    End Function

    Public ReadOnly Property BelegJahr As Int16
        Get
            Return _belegJahr
        End Get
    End Property

    Public ReadOnly Property Versandeinheit As String
        Get
            Return _versandeinheit
        End Get
    End Property
End Class

Public Class PalettenKeys
    Inherits KeyedCollection(Of String, PaletteKey)

    Protected Overrides Function GetKeyForItem(item As PaletteKey) As String
        Return item.ToString()
    End Function

    Public Sub AddKey(sVersandeinheit As String, nBelegJahr As Int16)
        ' Builds the same text as ToString so the lookup matches GetKeyForItem; without this check
        ' Add would throw on a duplicate key.
        If Contains($"{sVersandeinheit}:{nBelegJahr}") Then Return
        Add(New PaletteKey(sVersandeinheit, nBelegJahr))
    End Sub

End Class
