' Keeps a list of ArtikelRM feedback entries and nets their stock quantities. GetChargeDelta
' totals one batch across the entries, adding type-2 quantities and subtracting type-7 ones.
' ToArtikelRMListSubstructedVS works on a copy built by Clone. On that copy, each Verschrottung
' entry consumes quantity from type-2 entries that started no later, batch by batch when it has
' batches. Entries left with zero quantity are then dropped.
Imports belnetor.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.Extensions

Public Class ArtikelRMList
    Inherits List(Of ArtikelRM)

    ''' <summary>
    ''' Batch names match case-insensitively, and only the first matching batch entry of each item
    ''' counts. A faBelId of 0 or less includes every item. Example: type-2 entries holding 10 and 4
    ''' of the batch and one type-7 entry holding 3 give 11.
    ''' </summary>
    Public Function GetChargeDelta(ByVal charge As String, Optional faBelId As Integer = 0) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
        Dim result = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag() With {.Charge = charge}

        Dim AList As IEnumerable(Of ArtikelRM) = Me
        If faBelId > 0 Then AList = Me.Where(Function(x) x.FaBelId = faBelId)

        For Each am In AList
            Dim ce = am.LagerPosition.ChargenCollection.FirstOrDefault(Function(c) c.Charge.ToLower = charge.ToLower)
            If ce Is Nothing Then Continue For

            If am.RueckmeldungTyp = 2 Then
                result.Menge += ce.Menge
            ElseIf am.RueckmeldungTyp = 7 Then
                result.Menge -= ce.Menge
            End If
        Next

        Return result
    End Function

    ''' <remarks> Clone Methode </remarks>
    Public Function Clone() As ArtikelRMList
        Dim clonedList = New ArtikelRMList()
        For Each i In Me
            clonedList.Add(i.Clone())
        Next
        Return clonedList
    End Function

    ''' <summary> Substrahiert Vorherstellungen. </summary>
    Public Function ToArtikelRMListSubstructedVS() As ArtikelRMList
        Dim clonedList = Me.Clone()

        'ArtikelRM muss verrechnet werden
        For Each vs In clonedList.Where(Function(x) x.RueckmeldungTyp = ArtikelRM.RueckmeldungTypEnum.Verschrottung)
            ' Entries are changed in place while the filtered sequence is read, and the list gains
            ' or loses no items until RemoveAll runs.
            clonedList.substructVs(vs)
        Next

        clonedList.RemoveAll(Function(x) x.LagerPosition.Menge = 0)

        Return clonedList
    End Function

    Private Sub substructVs(ByVal vs As ArtikelRM)
        If vs.LagerPosition.ChargenCollection.Count > 0 Then
            vs.LagerPosition.ChargenCollection.ForEach(
                Sub(x)
                    substructVsCharge(vs, x)
                End Sub)
        Else
            ' Without batches, type-2 entries started no later are consumed in list order. The
            ' smaller quantity is subtracted from the larger one, and the smaller side is set to
            ' zero.
            For Each i In Me.Where(Function(x) x.RueckmeldungTyp = 2 And x.DatumZeitStart <= vs.DatumZeitStart)
                If i.LagerPosition.Menge >= vs.LagerPosition.Menge Then
                    i.LagerPosition.Substruct(vs.LagerPosition)
                    vs.LagerPosition.Menge = 0
                    vs.LagerPosition.MengeBasis = 0
                Else
                    vs.LagerPosition.Substruct(i.LagerPosition)
                    i.LagerPosition.Menge = 0
                    i.LagerPosition.MengeBasis = 0
                End If
            Next
        End If
    End Sub

    Private Sub substructVsCharge(ByVal vs As ArtikelRM, ByVal vsCharge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag)
        'ArtikelRM muss verrechnet werden
        For Each i In Me.Where(Function(x) x.RueckmeldungTyp = 2 And x.DatumZeitStart <= vs.DatumZeitStart And x.ContainsCharge(vsCharge.Charge))
            Dim iCharge = i.LagerPosition.ChargenCollection.First(Function(x) x.Charge.ToLower = vsCharge.Charge.ToLower)
            ' The smaller of the two batch quantities is taken off both sides, and vs's Menge and
            ' MengeBasis shrink by that same amount. Example: vsCharge 5 against entries holding 3
            ' and then 4 leaves those entries at 0 and 2. vsCharge reaches 0, so the loop stops.
            If iCharge.Menge >= vsCharge.Menge Then
                iCharge.Menge -= vsCharge.Menge
                vs.LagerPosition.Menge -= vsCharge.Menge
                vs.LagerPosition.MengeBasis -= vsCharge.Menge
                vsCharge.Menge = 0
            Else
                vs.LagerPosition.Menge -= iCharge.Menge
                vs.LagerPosition.MengeBasis -= iCharge.Menge
                vsCharge.Menge -= iCharge.Menge
                iCharge.Menge = 0
            End If
            If vsCharge.Menge = 0 Then Exit For
        Next
    End Sub
End Class
