''' <summary>
''' Typed view over the base charge collection. Both indexers and every loop cast base items to
''' abaSollCharge, so a foreign item type throws InvalidCastException. Dirty is true as soon as any
''' charge is dirty, and Gesamtmenge adds up every Menge, giving 0 when the collection is empty.
''' FaBelID and FaBelPosID take the document and position handles from the first charge only and
''' return 0 when the collection is empty.
''' </summary>
Public Class abaSollChargen
    Inherits belnetor.OfficeLine.Integration.Chargen.ISollChargenCollectionBase

    Default Public Overloads ReadOnly Property Item(key As String) As abaSollCharge
        Get
            Return CType(MyBase.Item(key), abaSollCharge)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(index As Integer) As abaSollCharge
        Get
            Return CType(MyBase.Item(index), abaSollCharge)
        End Get
    End Property

    Public Shadows ReadOnly Property Dirty As Boolean
        Get
            For Each x As abaSollCharge In MyBase.Items
                If x.Dirty = True Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property Gesamtmenge As Decimal
        Get
            Dim r As Decimal = 0
            For Each x As abaSollCharge In MyBase.Items
                r += (x.Menge)
            Next
            Return r
        End Get
    End Property

    Public ReadOnly Property FaBelID As Integer
        Get
            Dim r As Integer
            If MyBase.Count > 0 Then
                r = Item(0).FaBelegPosition.BelegHandle
            End If
            Return r
        End Get
    End Property

    Public ReadOnly Property FaBelPosID As Integer
        Get
            Dim r As Integer
            If MyBase.Count > 0 Then
                r = Item(0).FaBelegPosition.BelegPositionsHandle
            End If
            Return r
        End Get
    End Property
End Class
