' Removes one MDE position reference from an MDE position: it lowers the position's quantities and
' takes the reference's batch, serial-number and shipping-unit entries out of the position's
' remaining references. The shared method first looks for the very same reference object and drops
' it whole. Otherwise it matches and consumes batch, serial and pallet entries one by one. Any
' base quantity still not taken off is then spread over the remaining references in list order.
Imports belnetor.OfficeLine.Integration.Paletten.Erweiterungen.Base
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Partial Public Class MdeBelegHelper

    Private _silentMode As Boolean = True
#Region "Helper"

    ''' <summary>
    ''' mdePos is changed in place; mdePosRefSubst is only read for its quantities and sub-entries,
    ''' and mitMenge decides whether the position's own totals are reduced as well as its
    ''' references.
    ''' </summary>
    Public Shared Sub SubstractMdePosRef(mdePos As MdeBelegPosition, mdePosRefSubst As MdePositionReferenz, mitMenge As Boolean)
        Try
            Dim subMdeRefMenge As Decimal = 0

            ' Only with mitMenge does the position itself lose the reference's base and processed
            ' quantity; Menge is then recomputed from the new base quantity in the position's
            ' quantity type.
            If mitMenge Then
                mdePos.MengeBasis -= mdePosRefSubst.MengeBasis
                mdePos.Menge = mdePos.ConvertBasisMenge(mdePos.MengeBasis, mdePos.MengeArt)
                mdePos.MengeVerarbeitet -= mdePosRefSubst.MengeVerarbeitet
            End If

            Dim succeeded As Boolean = False
            ' The upper bound is fixed before the loop, so RemoveAt is only valid here because the
            ' loop exits right after removing.
            Dim count As Integer = mdePos.MdePosReferenzen.Count - 1
            For i As Integer = 0 To count
                Dim refPos As MdePositionReferenz = mdePos.MdePosReferenzen(i)
                ' Is compares object identity, so an equal-looking but separate reference object
                ' is not matched here and falls through to the entry-by-entry matching below.
                If refPos Is mdePosRefSubst Then
                    mdePos.MdePosReferenzen.RemoveAt(i)
                    subMdeRefMenge += refPos.MengeBasis
                    succeeded = True
                    Exit For
                End If
            Next

            ' When the identical object was removed, the method ends here, skipping batch, serial
            ' and pallet matching and the final redistribution.
            If succeeded Then Exit Sub

            ' Chargen prüfen
            If mdePosRefSubst.MdePosRefChargen.Any Then

                ' Each batch entry of the subtracted reference is searched across all remaining
                ' references until its whole quantity is found.
                For Each chargePosRef As MdePositionRefCh In mdePosRefSubst.MdePosRefChargen
                    succeeded = False
                    ' found is declared outside the reference loop, so partial amounts taken from
                    ' several references add up toward one batch entry.
                    Dim found As Decimal = 0

                    For Each refPos As MdePositionReferenz In mdePos.MdePosReferenzen
                        ' Batch names are compared after ToUpperInvariant, so case differences
                        ' still match.
                        Dim possibleRemovePositions As IList(Of MdePositionRefCh) = refPos.MdePosRefChargen.Where(Function(p) p.Charge.ToUpperInvariant = chargePosRef.Charge.ToUpperInvariant).ToList
                        ' An entry with exactly the same quantity is removed whole; otherwise the
                        ' quantity is consumed from several entries of the same batch.
                        Dim entryToRemove As MdePositionRefCh = possibleRemovePositions.Where(Function(p) p.Menge = chargePosRef.Menge).FirstOrDefault
                        If entryToRemove IsNot Nothing Then
                            refPos.MdePosRefChargen.Remove(entryToRemove)
                            ' The batch quantity is taken directly off the reference's base
                            ' quantity and counted in subMdeRefMenge, so the final redistribution
                            ' does not take it off again.
                            refPos.MengeBasis -= entryToRemove.Menge
                            refPos.Menge = mdePos.ConvertBasisMenge(refPos.MengeBasis, refPos.Parent.MengeArt)
                            subMdeRefMenge += entryToRemove.Menge
                            succeeded = True
                            Exit For
                        Else
                            ' Example: 10 needed, candidates 4 and 8: the first gives 4 and drops
                            ' to 0, the second gives the remaining 6 and keeps 2, and found
                            ' reaches 10.
                            For Each chargenEintrag As MdePositionRefCh In possibleRemovePositions
                                Dim toRem As Decimal = chargePosRef.Menge - found
                                If chargenEintrag.Menge >= toRem Then
                                    'rest entfernen

                                    chargenEintrag.Menge -= toRem
                                    found += toRem

                                    refPos.MengeBasis -= toRem
                                    refPos.Menge = mdePos.ConvertBasisMenge(refPos.MengeBasis, refPos.Parent.MengeArt)
                                    subMdeRefMenge += toRem
                                Else
                                    'voll entfernen

                                    If chargenEintrag.Menge > 0 Then
                                        found += chargenEintrag.Menge
                                        refPos.MengeBasis -= chargenEintrag.Menge
                                        refPos.Menge = mdePos.ConvertBasisMenge(refPos.MengeBasis, refPos.Parent.MengeArt)


                                        subMdeRefMenge += chargenEintrag.Menge

                                        chargenEintrag.Menge = 0
                                    End If
                                End If

                                If found >= chargePosRef.Menge Then
                                    succeeded = True
                                    Exit For
                                End If
                            Next

                            If found > 0 Then
                                ' Entries emptied to zero by the loop above are removed from the
                                ' reference; entries with quantity left stay.
                                If possibleRemovePositions.Any(Function(p) p.Menge = 0) Then
                                    For Each chargenEintrag As MdePositionRefCh In possibleRemovePositions.Where(Function(p) p.Menge = 0).ToList

                                        refPos.MdePosRefChargen.Remove(chargenEintrag)
                                    Next
                                End If
                            End If
                        End If

                        If succeeded Then Exit For
                    Next
                    ' A shortfall is only written to debug output; no exception is raised and the
                    ' method continues with what was taken.
                    If Not succeeded Then
                        Debug.Print("Sustract Charge '{0}' fehlgeschlagen, nur Menge '{1}' von '{2}' entfernt", chargePosRef.Charge, found, chargePosRef.Menge)
                    End If
                Next
            End If


            ' Serialnummern prüfen
            If mdePosRefSubst.MdePosRefSeriennummern.Any Then

                ' Serial numbers match case-insensitively, and the first matching entry in the
                ' first reference that has one is removed; no quantity changes here.
                For Each snPosRef As MdePositionRefSn In mdePosRefSubst.MdePosRefSeriennummern
                    succeeded = False

                    For Each refPos As MdePositionReferenz In mdePos.MdePosReferenzen
                        Dim possibleRemovePositions As IList(Of MdePositionRefSn) = refPos.MdePosRefSeriennummern.Where(Function(p) p.Seriennummer.ToUpperInvariant = snPosRef.Seriennummer.ToUpperInvariant).ToList
                        Dim entryToRemove As MdePositionRefSn = possibleRemovePositions.FirstOrDefault

                        If entryToRemove IsNot Nothing Then
                            refPos.MdePosRefSeriennummern.Remove(entryToRemove)

                            succeeded = True
                            Exit For
                        End If
                    Next

                    If Not succeeded Then
                        Debug.Print("Sustract Seriennummer '{0}' fehlgeschlagen", snPosRef.Seriennummer)
                    End If
                Next
            End If

            ' Versandeinheiten prüfen
            If mdePosRefSubst.MdePosRefPaletten.Any Then

                For Each palPosRef As MdePositionRefPal In mdePosRefSubst.MdePosRefPaletten
                    succeeded = False
                    ' foundMengeBasis, like found for batches, accumulates across references for
                    ' one shipping unit.
                    Dim foundMengeBasis As Decimal = 0

                    For Each refPos As MdePositionReferenz In mdePos.MdePosReferenzen
                        Dim possibleRemovePositions As IList(Of MdePositionRefPal) = refPos.MdePosRefPaletten.Where(Function(p) p.Versandeinheit = palPosRef.Versandeinheit AndAlso p.Belegjahr = palPosRef.Belegjahr).ToList
                        ' An exact match also needs the same StID, ReferenzStID and base quantity;
                        ' matching on shipping unit and document year alone leads to partial
                        ' consumption.
                        Dim entryToRemove As MdePositionRefPal = possibleRemovePositions.Where(Function(p) p.Versandeinheit = palPosRef.Versandeinheit AndAlso p.Belegjahr = palPosRef.Belegjahr AndAlso p.StID = palPosRef.StID AndAlso p.ReferenzStID = palPosRef.ReferenzStID AndAlso p.MengeBasis = palPosRef.MengeBasis).FirstOrDefault
                        If entryToRemove IsNot Nothing Then
                            refPos.MdePosRefPaletten.Remove(entryToRemove)
                            succeeded = True
                            Exit For
                        Else
                            ' Pallet entries are consumed like batches, but neither the
                            ' reference's base quantity nor subMdeRefMenge is changed here, so
                            ' pallet amounts are still taken off by the redistribution below.
                            For Each palPosEintrag As MdePositionRefPal In possibleRemovePositions

                                Dim palMenge As Decimal = palPosRef.MengeBasis - foundMengeBasis
                                If palPosEintrag.MengeBasis >= palMenge Then
                                    'rest entfernen

                                    palPosEintrag.MengeBasis -= palMenge
                                    foundMengeBasis += palMenge
                                Else
                                    'voll entfernen

                                    If palPosEintrag.MengeBasis > 0 Then
                                        foundMengeBasis += palPosEintrag.MengeBasis
                                        palPosEintrag.MengeBasis = 0
                                    End If
                                End If
                                If foundMengeBasis >= palPosRef.MengeBasis Then
                                    succeeded = True
                                    Exit For
                                End If
                            Next

                            If foundMengeBasis > 0 Then
                                If possibleRemovePositions.Any(Function(p) p.MengeBasis = 0) Then
                                    For Each palPosEintrag As MdePositionRefPal In possibleRemovePositions.Where(Function(p) p.MengeBasis = 0).ToList
                                        refPos.MdePosRefPaletten.Remove(palPosEintrag)
                                    Next
                                End If
                            End If
                        End If
                        If succeeded Then Exit For
                    Next
                    If Not succeeded Then
                        Debug.Print("Sustract Versandeinheit '{0}' fehlgeschlagen, nur Menge '{1}' von '{2}' entfernt", palPosRef.Versandeinheit, foundMengeBasis, palPosRef.MengeBasis)
                    End If
                Next
            End If

            'Sollte es ein lagerartikel ohne chargen / versandeinheiten sein, die Menge verteilen
            If subMdeRefMenge < mdePosRefSubst.MengeBasis Then
                ' References are reduced in list order, each by at most its own base quantity.
                ' Example: 10 to subtract and references holding 3 and 9 leave 0 and 2; references
                ' reduced to zero stay in the list.
                For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                    If subMdeRefMenge < mdePosRefSubst.MengeBasis Then
                        Dim subMenge As Decimal = Math.Min(mdePosRef.MengeBasis, (mdePosRefSubst.MengeBasis - subMdeRefMenge))
                        mdePosRef.MengeBasis -= subMenge
                        mdePosRef.Menge = mdePos.ConvertBasisMenge(mdePosRef.MengeBasis, mdePosRef.Parent.MengeArt)
                        subMdeRefMenge += subMenge
                    End If
                Next
            End If
        Catch ex As Exception
            ' The caught exception is rethrown unchanged with its original stack trace.
            Throw
        End Try
    End Sub

#End Region

End Class
