' Holds an interval's FA entries keyed by each item's string CollectionKey; Add rejects a
' duplicate key with ArgumentException.
Imports System.Collections.ObjectModel
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.Grobplan
Public Class GrobplanApArtikelIntervallFaCollection
  Inherits KeyedCollection(Of String, GrobplanApArtikelIntervallFa)

#Region "Konstruktor"

  Public Sub New()
    MyBase.New()
  End Sub

#End Region

#Region "Methoden"

  Public Shadows Sub Add(ByVal item As GrobplanApArtikelIntervallFa)
    MyBase.Add(item)
  End Sub

  Public Shadows Sub Clear()
    MyBase.Clear()
  End Sub

  Public Function Exists(ByVal key As String) As Boolean
    Return MyBase.Contains(key)
  End Function

  ''' <summary>
  ''' Checks Contains first, so an unknown key yields Nothing where the base indexer would throw
  ''' KeyNotFoundException.
  ''' </summary>
  Public Function ItemByKey(ByVal key As String) As GrobplanApArtikelIntervallFa
    If Not Exists(key) Then
      Return Nothing
    End If
    Return MyBase.Item(key)
  End Function
#End Region

#Region "Private Methods"

  Protected Overrides Function GetKeyForItem(ByVal item As GrobplanApArtikelIntervallFa) As String
    Return item.CollectionKey
  End Function

#End Region

End Class
