' The search for an MDE position that a document position or parts-list entry joins when the kind merges target
' positions (MdeBelegConverterBaseAbf.MdePositionen calls it, MdeBelegConverterVersandVk overrides it): the first position whose
' criteria, as the release settings of the kind switch them on, all match - the same rules as GetExistingMdePos for
' resource lines.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Wawi.BelegEngine

Partial Public MustInherit Class MdeBelegConverterBaseAbf

    ''' <summary>
    ''' Candidates are the document's top-level positions, or the parts list of mdePosParent when
    ''' one is given. Each criterion the settings enable skips a candidate on mismatch, and a
    ''' criterion that is off never rejects one. The first survivor is returned; without settings or
    ''' without a match the result is Nothing.
    ''' </summary>
    Public Overridable Function GetExistingMdePosition(ByVal posElement As AbfBelegPositionsBaseElement, ByVal platzId As Integer, ByVal mdePosParent As MdeBelegPosition, ByVal istFertigungsartikel As Boolean) As MdeBelegPosition
        Dim einst As belnetor.Mde.Grundlagen.MdeBelegartenFreigabeEinstellungenPositionenItem = FreigabeEinstellungenPosition
        If einst Is Nothing Then Return Nothing

        Dim kandidaten As New List(Of MdeBelegPosition)
        If mdePosParent Is Nothing Then
            kandidaten.AddRange(MdeBeleg.MdePositionen)
        Else
            kandidaten.AddRange(mdePosParent.Stueckliste)
        End If

        For Each mdePos As MdeBelegPosition In kandidaten
            If einst.Artikelnummer AndAlso Not Object.Equals(posElement.Artikelnummer, mdePos.Artikelnummer) Then Continue For
            If einst.AuspraegungId AndAlso Not Object.Equals(posElement.AuspraegungsHandle, mdePos.AuspraegungID) Then Continue For
            If einst.Bezeichnung1 AndAlso Not Object.Equals(posElement.Bezeichnung1, mdePos.Bezeichnung1) Then Continue For
            If einst.Bezeichnung2 AndAlso Not Object.Equals(posElement.Bezeichnung2, mdePos.Bezeichnung2) Then Continue For
            If einst.Mengeneinheit AndAlso Not Object.Equals(posElement.Mengeneinheit, mdePos.Mengeneinheit) Then Continue For
            If einst.Einzelpreis AndAlso Not Object.Equals(posElement.Einzelpreis, mdePos.Einzelpreis) Then Continue For
            If einst.Liefertermin AndAlso posElement.istBelegPosition Then
                ' The delivery date is checked only for document positions. One differing
                ' reference rejects the candidate, so a candidate with no references passes.
                If mdePos.MdePosReferenzen.Any(Function(r As MdePositionReferenz) r.Liefertermin <> posElement.BelegPosition.Liefertermin) Then Continue For
            End If
            If einst.LagerplatzId AndAlso Not Object.Equals(platzId, mdePos.LagerplatzID) Then Continue For
            If einst.Standort OrElse einst.Lager Then
                Dim platzItem As BusinessLogic.LagerplatzCacheItem = LagerplatzCache.AddNotExistingItem(Man, platzId, LagerplatzCache)
                Dim mdePlatzItem As BusinessLogic.LagerplatzCacheItem = LagerplatzCache.AddNotExistingItem(Man, mdePos.LagerplatzID, LagerplatzCache)
                ' If either location cannot be resolved from the cache, warehouse and site are not
                ' compared, and the candidate passes both checks.
                If platzItem IsNot Nothing AndAlso mdePlatzItem IsNot Nothing Then
                    If einst.Lager AndAlso Not Object.Equals(platzItem.Lagerkennung, mdePlatzItem.Lagerkennung) Then Continue For
                    If einst.Standort AndAlso Not Object.Equals(platzItem.Standort, mdePlatzItem.Standort) Then Continue For
                End If
            End If
            If einst.Farbe AndAlso PositionMitFarbe Then
                ' The candidate is compared with the converter's current colour (PosFarbeId,
                ' PosFarbeIdHex), not with a colour from the element. Both the ID and the hex form
                ' must match.
                If Not Object.Equals(PosFarbeId, mdePos.FarbeID) OrElse Not Object.Equals(PosFarbeIdHex, mdePos.FarbeIDHex) Then Continue For
            End If
            Return mdePos
        Next
        Return Nothing
    End Function

End Class
