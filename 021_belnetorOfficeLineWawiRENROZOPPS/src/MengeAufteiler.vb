''' <summary>
''' Splits a quantity over a list of items, writing each share into TeilMenge while Menge holds the
''' available amount. Aufteilen rounds the quantity to the given decimals and does nothing for a
''' zero quantity or an empty list. FIFO fills items in list order up to their Menge, skipping zero
''' items, and throws when the quantity exceeds the total; 5 over 2, 0, 4 gives 2, 0, 3.
''' Proportional shares by each item's fraction of the total and adds the rounding remainder to the
''' last item; 10 over 1, 1, 1 with 0 decimals gives 3, 3, 4. SubstructAufteilung then deducts each
''' share from Menge and resets it.
''' </summary>
Public Class MengeAufteilerItem
    Public Id As String
    Public Menge As Decimal
    Public TeilMenge As Decimal
End Class


Public Enum AufteilungMethod
    FIFO
    Proportional
End Enum


Public Class MengeAufteiler
    Public Shared Function SubstructAufteilung(ByVal list As IEnumerable(Of MengeAufteilerItem)) As IEnumerable(Of MengeAufteilerItem)
        For Each l In list
            l.Menge = l.Menge - l.TeilMenge
            l.TeilMenge = 0
        Next

        Return list
    End Function


    Public Shared Sub Aufteilen(ByRef list As List(Of MengeAufteilerItem), ByVal menge As Decimal, ByVal mengeNks As Int16, ByVal method As AufteilungMethod)
        If menge = 0 Then
            Exit Sub
        End If
        If list.Count = 0 Then
            Exit Sub
        End If
        menge = Math.Round(menge, mengeNks)
        If method = AufteilungMethod.Proportional Then
            AufteilenProportional(menge, mengeNks, list)
        ElseIf method = AufteilungMethod.FIFO Then
            AufteilenFIFO(menge, mengeNks, list)
        End If

    End Sub

    Private Shared Sub AufteilenFIFO(ByVal menge As Decimal, ByVal mengeNks As Int16, ByRef list As List(Of MengeAufteilerItem))
        Dim totalSum As Decimal = list.Sum(Function(x) x.Menge)

        Dim rest As Decimal = menge
        'Rest bei FIFO und LIFO ist immer 0 (nullable)

        If rest > totalSum Then
            Throw New ArgumentException("FIFO/LIFO Aufteilung nicht möglich, da aufzuteilende Menge größer als Gesamtmenge.")
        End If

        Dim item As MengeAufteilerItem = Nothing
        For i As Integer = 0 To list.Count - 1
            item = list(i)
            If item.Menge = 0 Then
                Continue For
            End If
            item.TeilMenge = IIf(item.Menge < rest, item.Menge, rest)
            rest = rest - item.TeilMenge
            If rest = 0 Then
                Return
            End If
        Next
    End Sub

    Private Shared Sub AufteilenProportional(ByVal menge As Decimal, ByVal mengeNks As Int16, ByRef list As List(Of MengeAufteilerItem))
        Dim totalSum As Decimal = list.Sum(Function(x) x.Menge)

        If totalSum = 0 Then
            Return
        End If
        Dim rest As Decimal = menge
        Dim item As MengeAufteilerItem = Nothing
        For Each it As MengeAufteilerItem In list
            item = it
            Dim prop As Double = item.Menge / totalSum
            item.TeilMenge = Math.Round(CDbl(menge) * prop, mengeNks)
            rest = rest - item.TeilMenge
        Next

        If rest <> 0 Then
            item.TeilMenge += rest
        End If
    End Sub
End Class
