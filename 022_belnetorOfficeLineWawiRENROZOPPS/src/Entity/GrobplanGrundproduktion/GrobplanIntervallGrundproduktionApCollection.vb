Imports System.Collections.ObjectModel

Namespace Entity.GrobplanGrundproduktion
    ''' <summary>
    ''' Workplace rows keyed by their CollectionKey, which falls back to ID.
    ''' </summary>
    Public Class GrobplanIntervallGrundproduktionApCollection
        Inherits KeyedCollection(Of String, GrobplanIntervallGrundproduktionAp)

        Public Sub New()
            ' not needed
        End Sub

        Public Overloads Sub Add(ByVal intervallAp As GrobplanIntervallGrundproduktionAp)
            ' A row without a positive ID gets the highest existing ID + 1. For example, IDs 1, 2,
            ' 5 give 6, and an empty collection gives 1. This must happen before MyBase.Add,
            ' because the key is taken from ID then. A duplicate key makes MyBase.Add throw.
            If intervallAp.ID <= 0 Then
                ' ID vergeben
                Dim aktID As Integer = 0
                For Each grobplanIntervallGrundproduktionArtikel As GrobplanIntervallGrundproduktionAp In Me
                    If grobplanIntervallGrundproduktionArtikel.ID > aktID Then
                        aktID = grobplanIntervallGrundproduktionArtikel.ID
                    End If
                Next  ' grobplanIntervallGrundproduktionArtikel
                intervallAp.ID = aktID + 1
            End If
            MyBase.Add(intervallAp)
        End Sub


        Public Overloads Sub Clear()
            MyBase.Clear()
        End Sub

        ''' <summary>
        ''' A target of Nothing does nothing. The clones come with ID 0, so the target's Add numbers
        ''' them again.
        ''' </summary>
        Public Sub CopyTo(ByVal grobplanIntervallGrundproduktionApCol As GrobplanIntervallGrundproduktionApCollection, ByVal parent As GrobplanIntervallGrundproduktion)
            If grobplanIntervallGrundproduktionApCol Is Nothing Then
                Exit Sub
            End If
            For Each grobplanIntervallGrundproduktionAp As GrobplanIntervallGrundproduktionAp In Me
                Dim clonedItem As GrobplanIntervallGrundproduktionAp = grobplanIntervallGrundproduktionAp.Clone(parent)
                grobplanIntervallGrundproduktionApCol.Add(clonedItem)
            Next  ' grobplanIntervallGrundproduktionAp
        End Sub

        ''' <returns>true, wenn der Arbeitsplatz bereits in dieser Collection vorhanden ist.
        ''' </returns>
        Public Function Exists(ByVal arbeitsplatz As String) As Boolean
            ' Linear search by workplace number that returns the first match. The collection key
            ' is not used here.
            For Each item As GrobplanIntervallGrundproduktionAp In Me
                If item.Arbeitsplatz = arbeitsplatz Then
                    Return True
                End If
            Next  ' item
            Return False
        End Function

        Public Function GetItemForArbeitsplatz(ByVal arbeitsplatz As String) As GrobplanIntervallGrundproduktionAp
            For Each item As GrobplanIntervallGrundproduktionAp In Me
                If item.Arbeitsplatz = arbeitsplatz Then
                    Return item
                End If
            Next  ' item
            Return Nothing
        End Function

        Protected Overrides Function GetKeyForItem(ByVal item As GrobplanIntervallGrundproduktionAp) As String
            Return item.CollectionKey
        End Function
    End Class
End Namespace
