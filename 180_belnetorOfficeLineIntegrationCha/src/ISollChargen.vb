' Declares a batch contract, a keyed collection of such batches and a provider contract that
' returns a collection for a production position. The collection indexes items by CollectionKey,
' but its string Remove and Exists match the text "RessourceNummer::Charge" built from each item,
' so these two lookups can differ from the base key lookup.
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Engine

Public Interface ISollCharge
    Property ID() As Integer
    Property Charge() As String
    Property CollectionKey() As String
    ReadOnly Property Mengeneinheit() As String
    ReadOnly Property Verfallsdatum() As Date
    ReadOnly Property FaBelegPosition() As BelegPosition
    Property Menge() As Decimal
    ReadOnly Property FreigabeStatus() As abaEnum.abaFREIGABE_STATUS
    ReadOnly Property FreigabeStatusText() As String
End Interface

Public Class ISollChargenCollectionBase
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ISollCharge)

    ''' <summary>
    ''' An ID of zero or less becomes one more than the highest existing ID, so IDs 3 and 7 give 8
    ''' and an empty collection gives 1. Positive IDs are kept as they are, even if repeated.
    ''' </summary>
    Public Sub Add(ByVal item As ISollCharge)
        If item.ID <= 0 Then
            Dim id As Integer = 0
            For Each _soll As ISollCharge In Me
                If _soll.ID > id Then
                    id = _soll.ID
                End If
            Next
            item.ID = id + 1
        End If
        MyBase.Add(item)
    End Sub

    Public Shadows Sub RemoveAt(ByVal index As Integer)
        MyBase.RemoveAt(index)
    End Sub

    Public Shadows Sub Remove(ByVal key As String)
        ' Scanning from the end removes only the last item whose text matches, then stops. An
        ' unmatched key changes nothing.
        For i As Integer = Me.Count - 1 To 0 Step -1
            Dim item As ISollCharge = Me(i)
            If String.Format("{0}::{1}", item.FaBelegPosition.RessourceNummer, item.Charge) = key Then
                Me.Remove(item)
                Exit For
            End If
        Next
    End Sub

    Public Shadows Sub Remove(ByVal item As ISollCharge)
        MyBase.Remove(item)
    End Sub

    Public Shadows Sub Clear()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' The key is read when an item is added, so a later change to CollectionKey leaves the stored
    ''' key stale.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As ISollCharge) As String
        'KeyField (item.CollectionKey)
        Return item.CollectionKey
    End Function

    Public Function Exists(ByVal key As String) As Boolean
        For Each _item As ISollCharge In Me
            If String.Format("{0}::{1}", _item.FaBelegPosition.RessourceNummer, _item.Charge) = key Then
                Return True
            End If
        Next
        Return False
    End Function

End Class

Public Interface IChargenDataProvider
    Function GetSollChargen(ByVal man As Mandant, ByVal faBelegPosition As BelegPosition) As ISollChargenCollectionBase
    Function FertigungsArtikelMitMaterialChargeVerwenden(ByVal man As Mandant, ByVal artikelnummer As String) As Boolean
    Function RessourcenPositionMitMaterialCharge(ByVal man As Mandant, ByVal ressourcennummer As String, ByVal fertigungsArtikelnummer As String, ByVal variante As String) As Boolean
End Interface
