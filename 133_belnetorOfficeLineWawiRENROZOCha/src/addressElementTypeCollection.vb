' Keeps a list of addresses (country, state, zip, city) and can render it as text, deep-copy it
' and merge in another list without adding duplicates. It also converts to and from the two schema
' array types for Aufzucht and Vorverarbeitung places. Each element's conversion is delegated to
' the matching method on addressElementType.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

''' <summary>
''' this class provides collection methods for <see cref="addressElementType"/> collections
''' </summary>
Public Class addressElementTypeCollection
    Inherits List(Of addressElementType)
    Public Overrides Function ToString() As String
        Dim result As New StringBuilder
        For Each adrElm In Me
            ' Entries are separated by a line break with none before the first, so two entries
            ' print as two lines of "Country State Zip City".
            If result.Length > 0 Then result.AppendLine()
            result.AppendFormat("{0} {1} {2} {3}", adrElm.Country, adrElm.State, adrElm.Zip, adrElm.City)
        Next
        Return result.ToString
    End Function

    Public Function Clone() As addressElementTypeCollection
        Dim result As New addressElementTypeCollection
        For Each item As addressElementType In Me
            ' Builds new items with the four fields copied, so changing the clone's items does not
            ' touch this list.
            result.Add(New addressElementType With {.City = item.City, .Country = item.Country, .State = item.State, .Zip = item.Zip})
        Next
        Return result
    End Function

    Public Sub Merge(ByVal list As addressElementTypeCollection)
        For Each mitem As addressElementType In list
            ' An entry counts as present only when City, Country, State and Zip are all equal; And
            ' evaluates all four comparisons.
            Dim currentItem = (From item In Me Where item.City = mitem.City And item.Country = mitem.Country And item.State = mitem.State And item.Zip = mitem.Zip).FirstOrDefault
            If currentItem Is Nothing Then
                ' A copy is added, not the incoming object. A duplicate later in the same incoming
                ' list then finds this copy and is skipped, while duplicates already in this list
                ' stay.
                Me.Add(New addressElementType With {.City = mitem.City, .Country = mitem.Country, .State = mitem.State, .Zip = mitem.Zip})
            End If
        Next
    End Sub

    ''' <summary>
    ''' For Each over a Nothing array throws NullReferenceException, so callers must pass an array,
    ''' possibly empty.
    ''' </summary>
    Public Shared Function FromOrtederAufzucht(ByVal items As addressElementType_Schema_Fleisch_2017_OrtederAufzucht()) As addressElementTypeCollection
        Dim result As New addressElementTypeCollection
        For Each item As addressElementType_Schema_Fleisch_2017_OrtederAufzucht In items
            result.Add(addressElementType.FromOrtederAufzucht(item))
        Next
        Return result
    End Function
    Public Function ToOrtederAufzucht() As addressElementType_Schema_Fleisch_2017_OrtederAufzucht()
        ' An empty collection yields an empty array, never Nothing.
        Dim result As New List(Of addressElementType_Schema_Fleisch_2017_OrtederAufzucht)
        For Each item As addressElementType In Me
            result.Add(item.ToOrtederAufzucht)
        Next
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Same conversion as FromOrtederAufzucht, for the Vorverarbeitung schema type.
    ''' </summary>
    Public Shared Function FromOrtederVorverarbeitung(ByVal items As addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung()) As addressElementTypeCollection
        Dim result As New addressElementTypeCollection
        For Each item As addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung In items
            result.Add(addressElementType.FromOrtederVorverarbeitung(item))
        Next
        Return result
    End Function
    Public Function ToOrtederVorverarbeitung() As addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung()
        ' As with ToOrtederAufzucht, an empty collection yields an empty array.
        Dim result As New List(Of addressElementType_Schema_Fleisch_2017_OrtederVorverarbeitung)
        For Each item As addressElementType In Me
            result.Add(item.ToOrtederVorverarbeitung)
        Next
        Return result.ToArray()
    End Function
End Class
