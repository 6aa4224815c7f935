' Holds batch entries (Charge) with quantities and combines them by batch name, compared without
' regard to case. Entries come from a ChargenEintragCollection or are created on demand by
' getCharge when merging. Merge adds quantities into the matching entry, Substract takes them off,
' ResetMenge zeroes them, and ToChargenEintragCollection converts the list back. Removals through
' RemoveAt and Remove report the removed entry to ItemRemoved listeners inside the assembly. Clone
' and Equals let a caller copy a set of batches and later compare the copy with the original.
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' collection of <see cref="Charge"/>
''' </summary>
Public Class ChargenCollection
    Inherits List(Of Charge)

    ''' <summary>
    ''' Event is raised when an item is removed
    ''' </summary>
    Friend Event ItemRemoved(e As ChargenCollectionEventArgs)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' A Nothing argument leaves the list empty. Each source entry is wrapped one to one with no
    ''' merging, so a name repeated in the source stays as separate entries here.
    ''' </summary>
    Public Sub New(chargen As ChargenEintragCollection)
        If chargen Is Nothing Then Return

        For Each ce In chargen
            Add(New Charge(ce))
        Next
    End Sub

    ''' <summary>
    ''' remove Charge from list
    ''' </summary>
    Public Overloads Sub RemoveAt(index As Integer)
        ' The entry is read before removal so the event can carry it; an index out of range throws
        ' before anything is removed or raised.
        Dim removedEntry = Me(index)
        MyBase.RemoveAt(index)
        RaiseEvent ItemRemoved(New ChargenCollectionEventArgs(removedEntry))
    End Sub

    ''' <summary>
    ''' remove a charge from collection
    ''' </summary>
    ''' <param name="item">the charge to remove</param>
    Public Overloads Sub Remove(item As Charge)
        Dim ind = MyBase.IndexOf(item)
        ' The event is raised only when the item was found and removed; an absent item is ignored
        ' without an error.
        If ind >= 0 Then
            MyBase.Remove(item)
            RaiseEvent ItemRemoved(New ChargenCollectionEventArgs(item))
        End If
    End Sub

    ''' <summary>
    ''' Keeps every entry but sets its quantity to 0.
    ''' </summary>
    Public Sub ResetMenge()
        For Each charge In Me
            charge.Menge = 0
        Next
    End Sub

    Public Function Clone() As ChargenCollection
        ' Each entry is copied with Charge.Clone into a new collection in the same order; an empty
        ' list gives a new empty collection.
        Dim clonedCharge As New ChargenCollection
        If Count = 0 Then Return clonedCharge

        For ind = 0 To Count - 1
            clonedCharge.Add(Item(ind).Clone)
        Next

        Clone = clonedCharge
    End Function

    Public Overloads Sub Merge(chargen As ChargenCollection)
        For Each charge In chargen
            Merge(charge)
        Next
    End Sub

    Public Overloads Sub Merge(chargen As ChargenEintragCollection)
        For Each charge In chargen
            Merge(charge)
        Next
    End Sub

    Public Overloads Sub Merge(charge As ChargenEintrag)
        ' Finds the entry by name ignoring case, creating it if missing, then adds the quantity.
        Dim c = getCharge(charge.Charge, True)
        c.Menge += charge.Menge
    End Sub

    Public Overloads Sub Merge(charge As Charge)
        ' Example: with entry "A" at 5, merging a Charge "a" with 3 leaves one entry "A" at 8,
        ' keeping the existing spelling.
        Dim c = getCharge(charge.Charge, True)
        c.Menge += charge.Menge
    End Sub

    Public Overloads Sub Substract(chargen As ChargenCollection)
        If chargen Is Nothing Then Return

        For Each charge In chargen
            Substract(charge)
        Next
    End Sub


    Public Overloads Sub Substract(chargen As ChargenEintragCollection)
        If (chargen Is Nothing) Then Return

        For Each c In chargen
            Substract(c)
        Next
    End Sub

    Public Overloads Sub Substract(charge As ChargenEintrag)
        ' Walks all entries from the end and subtracts from every entry whose name matches
        ' ignoring case, so repeated names all lose the quantity; no match leaves the list
        ' unchanged without an error.
        For ind = count - 1 To 0 Step -1
            Dim c = Item(ind)
            If (c.Charge.ToLower = charge.Charge.ToLower) Then
                c.Menge -= charge.Menge
            End If
        Next
    End Sub

    Public Overloads Sub Substract(charge As Charge)
        ' Only the first matching entry is reduced, and a missing batch throws OfficeLineException
        ' with the ErrorChargeNotFound text. No lower bound is checked, so 2 minus 5 leaves -3.
        Dim aCharge = getCharge(charge.Charge)
        If (aCharge Is Nothing) Then
            Throw New OfficeLineException(
                String.Format(My.Resources.Resources.ErrorChargeNotFound, charge))
        End If
        aCharge.Menge -= charge.Menge
    End Sub

    Public Function ItemByKey(ByVal key As String) As Charge
        ' Returns the first entry whose name equals key ignoring case, or Nothing.
        Dim ce As Charge
        For Each ce In Me
            If (ce.Charge.ToLower = key.ToLower) Then
                Return ce
            End If
        Next
        Return Nothing
    End Function

    Public Function Exists(ByVal key As String) As Boolean
        Dim ce As Charge
        For Each ce In Me
            If (ce.Charge.ToLower = key.ToLower) Then
                Return True
            End If
        Next
        Return False
    End Function


    Private Function getCharge(charge As String) As Charge
        Return getCharge(charge, False)
    End Function

    ''' <summary>
    ''' Lookup shared by Merge, Substract and Equals: the first case-insensitive name match wins.
    ''' When none matches and addIfNotExists is True, a new Charge with that name is appended and
    ''' returned; otherwise the result is Nothing.
    ''' </summary>
    Private Function getCharge(charge As String, addIfNotExists As Boolean) As Charge
        Dim aCharge As Charge
        For Each aCharge In Me
            If (String.Equals(aCharge.Charge.ToLower, charge.ToLower)) Then
                Return aCharge
            End If
        Next

        If Not addIfNotExists Then
            Return Nothing
        End If

        ' add new
        aCharge = New Charge
        aCharge.Charge = charge
        Add(aCharge)
        Return aCharge
    End Function

    Public Function ToChargenEintragCollection() As ChargenEintragCollection
        ' Converts each entry in order through Charge.ToChargenEintrag.
        Dim ceCollection As New ChargenEintragCollection
        For ind = 0 To Count - 1
            ceCollection.Add(Item(ind).ToChargenEintrag)
        Next
        Return ceCollection
    End Function

    ''' <summary>True when both hold the same batches (name, case ignored as in getCharge) with the same quantities;
    ''' 019's PalettePosition.Equals compares a position with its copy by this.</summary>
    Public Overloads Function Equals(chargen As ChargenCollection) As Boolean
        If chargen Is Nothing OrElse chargen.Count <> Count Then Return False
        For Each aCharge As Charge In Me
            ' The lookup runs on the other list with addIfNotExists False, so comparing never adds
            ' entries there.
            Dim other As Charge = chargen.getCharge(aCharge.Charge, False)
            If other Is Nothing OrElse other.Menge <> aCharge.Menge Then Return False
        Next
        Return True
    End Function

End Class
