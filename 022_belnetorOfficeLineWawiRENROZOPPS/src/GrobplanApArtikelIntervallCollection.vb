' Holds an article's interval entries keyed by the Date from each item's CollectionKey, so an
' article has at most one entry per date, and Add throws ArgumentException for a second one.
Imports System.Collections.ObjectModel
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.Grobplan
Public Class GrobplanApArtikelIntervallCollection
  Inherits KeyedCollection(Of Date, GrobplanApArtikelIntervall)


#Region "Konstruktor"

  Public Sub New()
    MyBase.New()
  End Sub

#End Region

#Region "Methoden"

  Public Shadows Sub Add(ByVal intervall As GrobplanApArtikelIntervall)
    MyBase.Add(intervall)
  End Sub

  Public Shadows Sub Clear()
    MyBase.Clear()
  End Sub

  Public Function Exists(ByVal key As Date) As Boolean
    Return MyBase.Contains(key)
  End Function

  ''' <summary>
  ''' Returns Nothing for a missing date rather than throwing; dates must match exactly, time of day
  ''' included.
  ''' </summary>
  Public Function ItemByKey(ByVal key As Date) As GrobplanApArtikelIntervall
    If Not Exists(key) Then
      Return Nothing
    End If
    Return MyBase.Item(key)
  End Function

#End Region

#Region "Private Methoden"

  Protected Overrides Function GetKeyForItem(ByVal item As GrobplanApArtikelIntervall) As Date
    Return item.CollectionKey
  End Function

#End Region

End Class
