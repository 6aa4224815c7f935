' Handles serial number collections as sets matched by exact string equality. Clone, Substruct and
' Merge work on a copy, so their inputs stay unchanged, and they throw when an entry is missing or
' duplicated. Pull instead moves entries out of the collection it is given.
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class SerienNummernCollectionExtensions

  ''' <summary>
  ''' Linear search that returns the first entry with an exactly equal Seriennummer, or Nothing when
  ''' none matches.
  ''' </summary>
  Public Shared Function GetSerienNr(serNummern As SeriennummernEintragCollection, serNr As String) As SeriennummernEintrag
    For Each nr In serNummern
      If nr.Seriennummer = serNr Then Return nr
    Next
    Return Nothing
  End Function


  Public Shared Function Clone(ByVal serNummern As SeriennummernEintragCollection) As SeriennummernEintragCollection
    Dim result As New SeriennummernEintragCollection()
    For Each item In serNummern
      Dim newItem As New SeriennummernEintrag()
      newItem.Seriennummer = item.Seriennummer
      result.Add(newItem)
    Next
    Return result
  End Function

  ''' <summary>
  ''' Removes each serial number of subSerNummern from a copy. One that is missing throws with its
  ''' number in the message.
  ''' </summary>
  Public Shared Function Substruct(serNummern As SeriennummernEintragCollection, subSerNummern As SeriennummernEintragCollection) As SeriennummernEintragCollection
    Dim result As SeriennummernEintragCollection = Clone(serNummern)
    For Each nr In subSerNummern
      Dim found As SeriennummernEintrag = GetSerienNr(result, nr.Seriennummer)
      If found Is Nothing Then
        Throw New OfficeLineException(String.Format(My.Resources.Resources.ErrorSerienNrNotFound, nr.Seriennummer))
      Else
        result.Remove(found)
      End If
    Next
    Return result
  End Function

  ''' <summary>
  ''' Appends copies of the second collection's entries to a copy of the first. A number already
  ''' present throws an OfficeLineException without a message.
  ''' </summary>
  Public Shared Function Merge(serNummern As SeriennummernEintragCollection, subSerienNummern As SeriennummernEintragCollection) As SeriennummernEintragCollection
    Dim result As SeriennummernEintragCollection = Clone(serNummern)
    For Each subSerienNummer In subSerienNummern
      If GetSerienNr(result, subSerienNummer.Seriennummer) IsNot Nothing Then
        Throw New OfficeLineException()
      End If
      result.Add(SerienNummerExtensions.Clone(subSerienNummer))
    Next
    Return result
  End Function

  ''' <summary>
  ''' Moves entries from the end of serNummern into the result, which changes the caller's
  ''' collection. For example, 5 entries and mengeBasis 2 move the entries at indexes 4 and 3. A
  ''' fraction such as 1.5 moves 2 entries.
  ''' </summary>
  Public Shared Function Pull(serNummern As SeriennummernEintragCollection, mengeBasis As Decimal) As SeriennummernEintragCollection


    ' A quantity greater than the number of entries throws before anything is moved.
    If mengeBasis > serNummern.Count Then
      Throw New Exception(String.Format("Die Anzahl der Seriennummern {0} entspricht nicht der benötigten Menge {1}.", serNummern.Count, mengeBasis))
    End If

    Dim result As New SeriennummernEintragCollection()
    For i = serNummern.Count - 1 To 0 Step -1 ''nicht per foreach wegen remove
      Dim serNr = serNummern(i)
      mengeBasis -= 1
      result.Add(serNr)
      serNummern.Remove(serNr)
      ' The stop check runs after each move, so a mengeBasis of 0 or less still moves one entry
      ' when the collection is not empty.
      If mengeBasis <= 0 Then Exit For
    Next

    Return result
  End Function

End Class
