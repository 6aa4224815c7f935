' Extension methods that treat a batch collection as a set of quantities keyed by batch name, with
' names compared without regard to case. Merge adds a quantity to a matching entry or appends a
' copy. Substruct lowers a matching entry and can reject missing batches or negative results. Pull
' and PullDescending take a requested quantity out of the positive entries, working forwards or
' backwards, and change the source entries in place. They return the taken parts, built with
' Merge. GetIntersection and isEqualTo compare two collections by name and quantity, while Clone,
' Summe and CollectionToList copy or summarize.
Namespace Extensions
    Public Module ChargenEintragCollection
        ''' <summary>
        ''' fügt Chargen zusammen
        ''' (Mengen addieren, falls identische Chargen gefunden werden)
        ''' </summary>
        ''' <param name="aChargenCollection">Ziel Collection</param>
        ''' <param name="chargen">Chargen Collection</param>
        <System.Runtime.CompilerServices.Extension> _
        Public Sub Merge(ByVal aChargenCollection As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                 ByVal chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection)
            ' Each source entry is merged one at a time, so two entries in chargen with the same
            ' batch name also add up in the target.
            For Each charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In chargen
                Merge(aChargenCollection, charge)
            Next
        End Sub

        ''' <summary>
        ''' fügt eine Charge zusammen
        ''' (die Menge wird summiert, falls bereits exisitiert)
        ''' </summary>
        ''' <param name="aChargenCollection">Chargen Collection</param>
        ''' <param name="charge">Charge</param>
        <System.Runtime.CompilerServices.Extension> _
        Public Sub Merge(ByVal aChargenCollection As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                 ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag)
            ' Names are compared after ToUpper, so "a1" and "A1" count as the same batch. Only the
            ' first match receives the quantity, and Charge must not be Nothing on either side
            ' because ToUpper is called on it.
            Dim ch As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = aChargenCollection.FirstOrDefault(Function(x) x.Charge.ToUpper = charge.Charge.ToUpper)

            If ch Is Nothing Then
                ' A copy is added instead of the caller's entry, so later merges into it leave the
                ' caller's object alone. Example: merging A1/5 into an empty collection adds a new
                ' A1/5, and merging a1/3 afterwards makes it A1/8.
                aChargenCollection.Add(charge.Clone)
            Else
                ' The existing entry is changed in place and keeps its own batch name and
                ' BestandsHandle; only the quantity of the incoming entry counts.
                ch.Menge += charge.Menge
            End If
        End Sub

        <System.Runtime.CompilerServices.Extension> _
        Public Function Clone(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
            ' Each entry is copied through ChargenEintrag.Clone, so changing quantities in the
            ' result does not touch the entries of aChargen.
            Dim result As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection

            For Each charge In aChargen
                result.Add(charge.Clone)
            Next

            Return result
        End Function

        <System.Runtime.CompilerServices.Extension> _
        Public Function Summe(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection) As Decimal
            ' An empty collection sums to 0.
            Return aChargen.Sum(Function(x) x.Menge)
        End Function

        ''' <summary>
        ''' Zieht eine Charge von einer ChargenCollection ab
        ''' </summary>
        ''' <param name="aChargen">Chargen</param>
        ''' <param name="chargen">Charge</param>
        <System.Runtime.CompilerServices.Extension> _
        Public Sub Substruct(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection)
            ' Missing batches throw and results below zero are rejected, because both flags are
            ' passed as False.
            For Each charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In chargen
                Substruct(aChargen, charge, False, False)
            Next
        End Sub

        <System.Runtime.CompilerServices.Extension> _
        Public Sub Substruct(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag)
            ' Uses the same defaults as the collection overload: a missing batch throws and the
            ' quantity may not go below zero.
            Substruct(aChargen, charge, False, False)
        End Sub

        <System.Runtime.CompilerServices.Extension> _
        Public Sub Substruct(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal ignoreNotExistingChargen As Boolean)
            ' Only the missing-batch handling can be chosen here; a negative result is still
            ' rejected for each entry.
            For Each charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In chargen
                Substruct(aChargen, charge, ignoreNotExistingChargen, False)
            Next
        End Sub

        <System.Runtime.CompilerServices.Extension> _
        Public Sub Substruct(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, _
                                     ByVal allowNegativeMenge As Boolean)
            ' A missing batch always throws here; only a negative result can be allowed.
            Substruct(aChargen, charge, False, allowNegativeMenge)
        End Sub

        <System.Runtime.CompilerServices.Extension> _
        Public Sub Substruct(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal ignoreNotExistingChargen As Boolean, _
                                     ByVal allowNegativeMenge As Boolean)
            ' Entries are subtracted one after another, so when an exception is thrown, the
            ' entries handled before it stay reduced.
            For Each charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In chargen
                Substruct(aChargen, charge, ignoreNotExistingChargen, allowNegativeMenge)
            Next
        End Sub

        <System.Runtime.CompilerServices.Extension> _
        Public Sub Substruct(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, _
                                     ByVal ignoreNotExistingChargen As Boolean, _
                                     ByVal allowNegativeMenge As Boolean)
            ' Uses the same case-insensitive match as Merge; only the first entry with that name
            ' is reduced.
            Dim ch As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = aChargen.FirstOrDefault(Function(x) x.Charge.ToUpper = charge.Charge.ToUpper)

            ' A batch that aChargen does not contain throws, unless ignoreNotExistingChargen is set;
            ' then it leaves the collection unchanged.
            If ch Is Nothing Then
                If Not ignoreNotExistingChargen Then Throw New ArgumentNullException(String.Format("Charge {0}", charge.Charge))
                Exit Sub
            Else
                ' Unless allowNegativeMenge is set, asking for more than is stored throws before
                ' anything changes. Example: with 4 stored and 6 requested, the message shows
                ' Sollmenge 6 and Istmenge 4; with the flag set, the entry becomes -2.
                If Not allowNegativeMenge And ch.Menge < charge.Menge Then Throw New ArgumentNullException(String.Format("Charge {0} (Sollmenge {1}, Istmenge {2})", charge.Charge, charge.Menge, ch.Menge))
                ' An entry that reaches 0 stays in the collection with quantity 0.
                ch.Menge -= charge.Menge
            End If
        End Sub

        ''' <summary>
        ''' holt die selektierte Menge aus den Chargen
        ''' </summary>
        ''' <param name="aChargen">Chargen Collection</param>
        ''' <param name="menge">zu ziehende Menge</param>
        ''' <returns>Chargen Collection</returns>
        ''' <remarks>
        ''' Es wird der Bestand der Collection vermindert, diese Werte sind im Ergebnis enthalten!
        ''' </remarks>
        <System.Runtime.CompilerServices.Extension> _
        Public Function Pull(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal menge As Decimal) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
            Dim result As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
            ' A requested quantity of zero or less returns an empty collection and leaves aChargen
            ' unchanged.
            If menge <= 0 Then Return result

            For Each charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In aChargen.Where(Function(x) x.Menge > 0)
                '1. Charge klonen und die entsprechende menge einsetzen
                Dim target As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = charge.Clone
                ' Each entry gives the smaller of its quantity and what is still requested.
                ' Example: with A/5, B/3, C/4 and a request of 7, A gives 5 (2 still needed), then
                ' B gives 2 and keeps 1. The result is A/5, B/2 and the source becomes A/0, B/1,
                ' C/4.
                If menge < target.Menge Then target.Menge = menge

                '2. die Menge von der gefundenen Charge abziehen
                charge.Menge -= target.Menge

                '3. zu ziehende Menge vermindern
                menge -= target.Menge

                '4. gefundene Menge in die ChargenCollection einfügen
                result.Merge(target)

                ' If the positive entries hold less than requested, the loop ends with quantity
                ' still outstanding, and the result is smaller than the request. Callers can spot
                ' this by comparing Summe with the amount they asked for.
                If menge = 0 Then Exit For
            Next

            Return result
        End Function

        ''' <summary>
        ''' holt die selektierte Menge aus den Chargen
        ''' Durchlauf startet am Ende
        ''' </summary>
        ''' <param name="aChargen">Chargen Collection</param>
        ''' <param name="menge">zu ziehende Menge</param>
        ''' <returns>Chargen Collection</returns>
        ''' <remarks>
        ''' Es wird der Bestand der Collection vermindert, diese Werte sind im Ergebnis enthalten!
        ''' </remarks>
        <System.Runtime.CompilerServices.Extension> _
        Public Function PullDescending(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                     ByVal menge As Decimal) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
            Dim result As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
            ' A requested quantity of zero or less returns an empty collection and leaves aChargen
            ' unchanged.
            If menge <= 0 Then Return result

            Dim lager = aChargen.Where(Function(x) x.Menge > 0)
            ' Walks the positive entries from last to first. Example: with A/5, B/3, C/4 and a
            ' request of 7, C gives 4 and B gives 3, while A stays at 5.
            For i As Integer = lager.Count - 1 To 0 Step -1
                '1. Charge klonen und die entsprechende menge einsetzen
                Dim charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = lager(i)
                Dim target As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = charge.Clone
                If menge < target.Menge Then target.Menge = menge

                '2. die Menge von der gefundenen Charge abziehen
                charge.Menge -= target.Menge

                '3. zu ziehende Menge vermindern
                menge -= target.Menge

                '4. gefundene Menge in die ChargenCollection einfügen
                result.Merge(target)

                ' Stops as soon as the request is met; if stock runs out first, the result holds
                ' less than requested, as in Pull.
                If menge = 0 Then Exit For
            Next

            ' The taken parts were collected last-first, so they are rebuilt in reverse to follow
            ' the source order. In the example, C/4, B/3 becomes B/3, C/4.
            Dim col As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
            For i = result.Count - 1 To 0 Step -1
                col.Add(result(i).Clone)
            Next

            ' The same result object is cleared and refilled, so the returned collection holds the
            ' reordered copies.
            result.Clear()
            result.AddRange(col)

            Return result
        End Function

        <System.Runtime.CompilerServices.Extension> _
        Public Function CollectionToList(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection) As String
            Dim sb As New System.Text.StringBuilder

            For Each charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In aChargen
                ' The separator is written only before the second and later names, which gives for
                ' example "A1, B2". An empty collection gives an empty text.
                If sb.Length > 0 Then sb.Append(", ")
                sb.Append(charge.Charge)
            Next

            Return sb.ToString
        End Function

        <System.Runtime.CompilerServices.Extension> _
        Public Function GetIntersection(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                        ByVal chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
            Dim result As New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection

            ' Each entry of chargen that has a match adds one entry, using Add instead of Merge,
            ' so a name repeated in chargen appears more than once in the result.
            For Each charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In chargen
                Dim charr As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = aChargen.GetIntersection(charge)
                ' Batches found only in aChargen, or only in chargen, are left out of the result.
                If charr IsNot Nothing Then result.Add(charr)
            Next

            Return result
        End Function

        <System.Runtime.CompilerServices.Extension> _
        Public Function GetIntersection(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                        ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag) As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag
            Dim ch As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = aChargen.FirstOrDefault(Function(x) x.Charge.ToUpper = charge.Charge.ToUpper)

            If ch Is Nothing Then Return Nothing

            ' The copy keeps the batch name and BestandsHandle of the aChargen entry, with its
            ' quantity capped at the requested one. Example: 5 stored and 3 requested gives 3, and
            ' 2 stored and 3 requested gives 2.
            Dim result As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = ch.Clone
            If result.Menge > charge.Menge Then
                result.Menge = charge.Menge
            End If

            Return result
        End Function

        ''' <summary>
        ''' prüft auf einen gleichen Chargenaufbau
        ''' </summary>
        ''' <param name="aChargen">Chargen</param>
        ''' <param name="chargen">Chargen</param>
        ''' <returns>True, wenn gleich</returns>
        <System.Runtime.CompilerServices.Extension> _
        Public Function isEqualTo(ByVal aChargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection, _
                                  ByVal chargen As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection) As Boolean
            ' Only chargen is checked for Nothing; aChargen is read at once through Count.
            If chargen Is Nothing Then Return False
            If Not aChargen.Count = chargen.Count Then Return False

            For Each ch As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In aChargen
                ' Names are compared here after ToLower, which is also case-insensitive. Equal
                ' counts plus a match for every entry of aChargen mean that each batch is present
                ' on both sides.
                Dim target As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag = chargen.FirstOrDefault(Function(c) c.Charge.ToLower = ch.Charge.ToLower)
                If target Is Nothing Then Return False

                ' Quantities must be equal as Decimal values, so 5 and 5.0 count as equal, but 5
                ' and 4 do not.
                If Not target.Menge = ch.Menge Then Return False
            Next

            Return True
        End Function
    End Module
End Namespace
