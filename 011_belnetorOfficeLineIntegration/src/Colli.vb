' Colli holds a GRAI, a ColliId, a quantity and a ChargenCollection of batches. ColliCollection
' keeps Colli objects keyed by CollectionKey and combines them by GRAI, compared without regard to
' case. Its Merge adds quantities and batches into the matching colli or creates one, Substract
' takes them off, and ResetMenge zeroes both levels. A key is either a GUID made on the first read
' of CollectionKey or, for a colli added without one, a "#n" counter value assigned by the
' collection. Removals through the collection's remove methods are reported to ItemRemoved
' listeners inside the assembly.
Imports System.Collections.ObjectModel

Public Class Colli

    Private _collectionKey As String = String.Empty
    Private _colliID As Integer = 0
    Private _grai As String = String.Empty
    Private _menge As Decimal = 0
    ''' <summary>
    ''' Created lazily by the Chargen property; Clear empties it only if it already exists.
    ''' </summary>
    Private WithEvents _chargen As ChargenCollection = Nothing


    Public ReadOnly Property Chargen() As ChargenCollection
        Get
            If (_chargen Is Nothing) Then
                _chargen = New ChargenCollection()
            End If
            Return _chargen
        End Get
    End Property

    ''' <summary>
    ''' Lets ColliCollection test for a missing key without the CollectionKey getter creating a
    ''' GUID.
    ''' </summary>
    Friend Function CollectionKeyEmpty() As Boolean
        Return String.IsNullOrEmpty(_collectionKey)
    End Function

    Public Property CollectionKey() As String
        Get
            ' Reading the key of a colli that has none fixes a new GUID as its key, so a colli
            ' read before being added to a ColliCollection is keyed by that GUID instead of a "#n"
            ' value.
            If (String.IsNullOrEmpty(_collectionKey)) Then
                _collectionKey = System.Guid.NewGuid().ToString()
            End If
            Return _collectionKey
        End Get
        Set(ByVal value As String)
            _collectionKey = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Uses the field directly, so an unset key gives an empty string and no GUID is created.
        Return String.Format("{0}", _collectionKey)
    End Function

    Public Function ToColliString() As String
        ' Only a positive ID yields text: ID 7 with GRAI "G1" gives "ColliID 7 (GRAY: G1)"; 0 or
        ' less gives an empty string.
        If _colliID > 0 Then
            Return String.Format("ColliID {0} (GRAY: {1})", _colliID, _grai)
        Else
            Return String.Empty
        End If
    End Function

    Public Property ColliId() As Integer
        Get
            Return _colliID
        End Get
        Set(ByVal value As Integer)
            _colliID = value
        End Set
    End Property

    Public Property GRAI() As String
        Get
            Return _grai
        End Get
        Set(ByVal value As String)
            _grai = value
        End Set
    End Property

    Public Property Menge() As Decimal
        Get
            Return _menge
        End Get
        Set(ByVal value As Decimal)
            _menge = value
        End Set
    End Property

    Public Sub CopyTo(colli As Colli, deep As Boolean)

        With colli
            ' Clear resets ID, quantity, GRAI and batches of the target but not its key, so the
            ' target keeps its own key unless this colli has one set.
            .Clear()

            If Not String.IsNullOrEmpty(_collectionKey) Then .CollectionKey = _collectionKey
            .ColliId = _colliID
            .GRAI = _grai
            .Menge = _menge

            ' A deep copy merges this colli's batches into the emptied target, which creates new
            ' Charge objects there; a shallow copy leaves the target's batches empty.
            If deep Then
                .Chargen.Clear()
                .Chargen.Merge(Chargen)
            End If

        End With

    End Sub


    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        If obj Is Me Then Return True

        ' GRAI is compared ignoring case, then ID, quantity and batches; CollectionKey is not
        ' compared, so a CopyTo copy under another key still counts as equal.
        Dim c As Colli = CType(obj, Colli)

        ' GRAI
        If Not String.Equals(c.GRAI.ToLower(), _grai.ToLower()) Then Return False

        ' ColliID
        If Not Object.Equals(c.ColliId, _colliID) Then Return False

        ' Menge
        If Not Decimal.Equals(c.Menge, _menge) Then Return False

        ' Chargen
        If Not Me.Chargen.Equals(c.Chargen) Then Return False
        c = Nothing

        Return True
    End Function


    ''' <summary>
    ''' CollectionKey is kept, so the colli stays under the same key in a ColliCollection.
    ''' </summary>
    Public Sub Clear()
        _colliID = 0
        _menge = 0
        _grai = String.Empty
        If _chargen IsNot Nothing Then
            _chargen.Clear()
        End If
    End Sub

End Class

''' <summary>
''' Keyed by each Colli's CollectionKey; lookups by GRAI scan the items in order.
''' </summary>
Public Class ColliCollection
    Inherits KeyedCollection(Of String, Colli)

    ''' <summary>
    ''' Fügt der Kollektion ein leeres Colli mit der angegebenen ID hinzu.
    ''' </summary>
    ''' <param name="colliID">ColliID</param>
    ''' <returns>das Colli</returns>
    Public Function AddColli(colliID As Integer) As Colli
        ' Adding calls GetKeyForItem, so the new colli, having no key yet, gets the next "#n" key.
        Dim aColli As New Colli
        aColli.ColliId = colliID
        Me.Add(aColli)
        Return aColli
    End Function

    Public Overloads Sub Add(colli As Colli)
        MyBase.Add(colli)
    End Sub


    ''' <summary>
    ''' Counter for generated keys; it only grows for this collection, so removing a colli never
    ''' makes its "#n" key come up again.
    ''' </summary>
    Private lastIndex As Integer = 0

    ''' <summary>
    ''' Raised only by RemoveAt and the two Remove overloads below, each time after the base removal
    ''' call.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1026")> _
    Friend Event ItemRemoved(e As ColliCollectionEventArgs)

    ''' <summary>
    ''' Entfernt das Colli aus der Kollektion
    ''' </summary>
    ''' <param name="index">Index</param>
    Public Overloads Sub RemoveAt(index As Integer)
        Dim removedEntry As Colli = Me(index)
        MyBase.RemoveAt(index)
        RaiseEvent ItemRemoved(New ColliCollectionEventArgs(removedEntry))
    End Sub

    ''' <summary>
    ''' Entfernt das Colli aus der Kollektion
    ''' </summary>
    ''' <param name="key">Key</param>
    Public Overloads Sub Remove(key As String)
        ' Looking up the colli first means an unknown key throws KeyNotFoundException before
        ' anything is removed or raised.
        Dim removedEntry As Colli = Me(key)
        MyBase.Remove(key)
        RaiseEvent ItemRemoved(New ColliCollectionEventArgs(removedEntry))
    End Sub

    ''' <summary>
    ''' Entfernt das Colli aus der Kollektion
    ''' </summary>
    ''' <param name="item">Colli</param>
    Public Overloads Sub Remove(item As Colli)
        MyBase.Remove(item)
        RaiseEvent ItemRemoved(New ColliCollectionEventArgs(item))
    End Sub

    Protected Overrides Function GetKeyForItem(item As Colli) As String
        ' KeyedCollection asks for the key when an item is added; a colli without a key gets "#1",
        ' "#2" and so on, written into the colli so later reads return the same key.
        If (item.CollectionKeyEmpty()) Then
            ' another empty colli
            lastIndex += 1
            item.CollectionKey = String.Format("#{0}", lastIndex.ToString())
        End If
        Return item.CollectionKey
    End Function

    Public Overloads Function Equals(collis As ColliCollection) As Boolean

        If (collis Is Nothing) Then Return False

        If Count <> collis.Count Then Return False

        ' Each colli here must exist in the other collection under the same key and be equal by
        ' Colli.Equals; with equal counts this makes the key sets match.
        For Each c As Colli In Me
            If Not collis.Contains(c.CollectionKey) OrElse Not c.Equals(collis(c.CollectionKey)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' liefert das Colli mit der angegebenen GRAI zurück.
    ''' Wenn nicht vorhanden, wird Nothing zurückgeliefert.
    ''' </summary>
    ''' <param name="grai">GRAI</param>
    ''' <returns>das Colli oder Nothing</returns>
    Public Function getColli(grai As String) As Colli
        ' Returns the first colli whose GRAI matches ignoring case, or Nothing.
        For Each c As Colli In Me
            If (c.GRAI.ToLower = grai.ToLower) Then
                Return c
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' liefert das Colli mit der angegebenen GRAI zurück.
    ''' Wenn nicht vorhanden, wird ein leeres Colli mit der angegebenen GRAI zurückgeliefert.
    ''' </summary>
    ''' <param name="grai">GRAI</param>
    ''' <param name="addIfNotExists">wenn True wird ein leeres Colli erstellt, wenn das zur GRAI gehoerige Colli noch nicht existiert</param>
    ''' <returns>das Colli</returns>
    Private Function getColli(grai As String, addIfNotExists As Boolean) As Colli
        For Each c As Colli In Me
            If (c.GRAI.ToLower = grai.ToLower) Then
                Return c
            End If
        Next

        If (Not addIfNotExists) Then
            Return Nothing
        End If

        ' add new
        Dim aCollo = Me.AddColli(0)
        aCollo.GRAI = grai
        Return aCollo
    End Function

    Public Overloads Sub Merge(collis As ColliCollection)
        If collis Is Nothing Then Return

        For Each col In collis
            Me.Merge(col)
        Next
    End Sub

    Public Overloads Sub Merge(colli As Colli)
        ' Example: with colli "X" at quantity 2, merging a colli "x" of quantity 3 gives one colli
        ' "X" at 5, and the incoming batches are merged into those of "X".
        Dim aColli = getColli(colli.GRAI, False)
        If (aColli Is Nothing) Then
            ' add new Colli
            aColli = getColli(colli.GRAI, True)
            ' neue Collo ID
            If (aColli.ColliId = 0 AndAlso colli.ColliId > 0) Then
                ' A newly created colli starts with ID 0 and quantity 0, so it takes a positive
                ' source ID and ends with the source's quantity; its key is a new "#n" value, not
                ' the source's key.
                aColli.ColliId = colli.ColliId
            End If
        End If
        aColli.Menge += colli.Menge
        aColli.Chargen.Merge(colli.Chargen)

    End Sub

    Public Overloads Sub Substract(collis As ColliCollection)
        If collis Is Nothing Then Return

        For Each col In collis
            Substract(col)
        Next
    End Sub


    Public Overloads Sub Substract(ByVal colli As Colli)
        ' A colli with quantity 0 is skipped whole, its batches included.
        If (colli.Menge = 0) Then
            ' kein Colli zum Zubuchen
            Return
        End If

        Dim Found As Boolean = False


        ' Every colli with a matching GRAI loses the quantity and the batches, not just the first;
        ' a batch missing from a matching colli makes ChargenCollection.Substract throw
        ' OfficeLineException.
        For ind = Me.Count - 1 To 0 Step -1
            Dim aCollo As Colli = Me(ind)

            If (aCollo.GRAI.ToLower = colli.GRAI.ToLower) Then
                Found = True
                aCollo.Menge -= colli.Menge
                aCollo.Chargen.Substract(colli.Chargen)
            End If
        Next

        If Not Found Then
            ' No match raises no error; Debug.Print writes the message only in builds with DEBUG
            ' defined.
            Debug.Print("Substract " & String.Format(My.Resources.ErrColliNotFound, colli.GRAI))
        End If
    End Sub

    ''' <summary>
    ''' Keeps every colli and batch but sets colli and batch quantities to 0.
    ''' </summary>
    Public Sub ResetMenge()
        For Each aColli As Colli In Me
            aColli.Menge = 0
            aColli.Chargen.ResetMenge()
        Next
    End Sub


End Class
