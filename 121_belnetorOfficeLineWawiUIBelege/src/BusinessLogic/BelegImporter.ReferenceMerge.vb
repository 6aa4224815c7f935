' Combines MDE position references during import by folding an incoming reference into an existing
' one, attaching it as a new reference, or taking it back out of a position. Each routine can
' first adjust the owning position's totals, but only when mitMenge is set. Quantities are always
' changed through MengeBasis, and Menge is then recomputed from it with ConvertBasisMenge and the
' position's MengeArt. Charges, serial numbers and pallets (Versandeinheiten) are matched by key
' and then added to, copied in or removed.
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports System.Linq
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Shared

Namespace BusinessLogic

    Public Class BelegImporter
        Inherits ImporterBase

        ''' <summary>
        ''' Adds the quantities and child collections of mdePosRefAdd into the existing mdePosRef;
        ''' mdePosRefAdd itself is only read. For example, with 10 on the reference and 5 incoming,
        ''' MengeBasis becomes 15 and Menge becomes ConvertBasisMenge(15, MengeArt).
        ''' </summary>
        Private Shared Sub MergeMdePosRef(mdePosRef As belnetor.OfficeLine.Wawi.MDE.MdePositionReferenz, mdePosRefAdd As belnetor.OfficeLine.Wawi.MDE.MdePositionReferenz, mitMenge As Boolean)
            Try

                If mitMenge Then
                    ' With mitMenge the parent position moves by the same MengeBasis and
                    ' MengeVerarbeitet as the reference, so both change together.
                    With mdePosRef.Parent
                        .MengeBasis += mdePosRefAdd.MengeBasis
                        .Menge = .ConvertBasisMenge(.MengeBasis, .MengeArt)
                        .MengeVerarbeitet += mdePosRefAdd.MengeVerarbeitet
                    End With
                End If

                With mdePosRef
                    .MengeBasis += mdePosRefAdd.MengeBasis
                    ' The reference has its Menge recomputed through its parent position, using
                    ' the position's MengeArt rather than a unit of its own.
                    .Menge = .Parent.ConvertBasisMenge(.MengeBasis, .Parent.MengeArt)
                    .MengeVerarbeitet += mdePosRefAdd.MengeVerarbeitet
                End With


                If mdePosRefAdd.MdePosRefChargen.Any Then


                    For Each mdePosRefCh In mdePosRefAdd.MdePosRefChargen

                        ' Charges match when both are Nothing or both are set and equal, so a
                        ' charge-less entry only ever merges with another charge-less entry. For
                        ' example, "A" matches "A", but never Nothing.
                        Dim mdePosRefCh1 = mdePosRef.MdePosRefChargen.Where(Function(p) p.Charge Is Nothing AndAlso mdePosRefCh.Charge Is Nothing OrElse
                                                                             p.Charge IsNot Nothing AndAlso mdePosRefCh.Charge IsNot Nothing AndAlso p.Charge = mdePosRefCh.Charge).FirstOrDefault()

                        If mdePosRefCh1 Is Nothing Then
                            ' When no charge matches, a new entry is created on the target and
                            ' filled from the incoming one. Otherwise only Menge is added, and the
                            ' other values of the existing entry are kept.
                            mdePosRefCh1 = mdePosRef.AddMdePositionCharge(mdePosRefCh.Charge)
                            mdePosRefCh1.CopyValues(mdePosRefCh, True)
                        Else
                            With mdePosRefCh1
                                .Menge += mdePosRefCh.Menge
                            End With
                        End If
                    Next

                End If

                If mdePosRefAdd.MdePosRefSeriennummern.Any Then


                    For Each mdePosRefSn In mdePosRefAdd.MdePosRefSeriennummern

                        ' Serial numbers are unique per reference: a new serial is copied in,
                        ' while a repeated one stops the merge.
                        Dim mdePosRefSn1 = mdePosRef.MdePosRefSeriennummern.Where(Function(p) p.Seriennummer = mdePosRefSn.Seriennummer).FirstOrDefault()

                        If mdePosRefSn1 Is Nothing Then
                            mdePosRefSn1 = mdePosRef.AddMdePositionSeriennummer(mdePosRefSn.Seriennummer)
                            mdePosRefSn1.CopyValues(mdePosRefSn, True)
                        Else
                            ' The exception aborts the whole merge. Quantities and any charges or
                            ' serials already merged before this point stay applied on mdePosRef
                            ' and its parent.
                            Throw New OfficeLineException(CType(25020, OLError), $"Seriennummer '{mdePosRefSn.Seriennummer}' bereits in MDE-Positionsreferenz vorhanden")
                        End If
                    Next

                End If

                If mdePosRefAdd.MdePosRefPaletten.Any Then


                    For Each mdePosRefPal In mdePosRefAdd.MdePosRefPaletten

                        Dim mdePosRefPal1 As MDE.MdePositionRefPal

                        ' When StID is positive, a pallet is identified by StID, ReferenzStID and
                        ' Versandeinheit together. Otherwise the Versandeinheit alone decides
                        ' which existing pallet it merges into.
                        If mdePosRefPal.StID > 0 OrElse mdePosRefPal.StID > 0 Then
                            mdePosRefPal1 = mdePosRef.MdePosRefPaletten.Where(Function(p) p.StID = mdePosRefPal.StID AndAlso p.ReferenzStID = mdePosRefPal.ReferenzStID AndAlso p.Versandeinheit = mdePosRefPal.Versandeinheit).FirstOrDefault
                        Else
                            mdePosRefPal1 = mdePosRef.MdePosRefPaletten.Where(Function(p) p.Versandeinheit = mdePosRefPal.Versandeinheit).FirstOrDefault
                        End If

                        If mdePosRefPal1 Is Nothing Then
                            mdePosRefPal1 = mdePosRef.AddMdePositionPalette(mdePosRefPal.Versandeinheit, mdePosRefPal.Belegjahr, mdePosRefPal.StID, mdePosRefPal.ReferenzStID)
                            mdePosRefPal1.CopyValues(mdePosRefPal, True, True)
                        Else
                            ' For a matching pallet, MengeBasis, Menge and Nettogewicht are summed
                            ' directly, without recomputing Menge through a unit conversion.
                            With mdePosRefPal1
                                .MengeBasis += mdePosRefPal.MengeBasis
                                .Menge += mdePosRefPal.Menge
                                .Nettogewicht += mdePosRefPal.Nettogewicht
                            End With
                        End If
                    Next

                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Attaches a fresh reference to mdePos and copies mdePosRefAdd's values into it, so the
        ''' position holds its own reference object. With mitMenge the position totals grow first by
        ''' the incoming MengeBasis and MengeVerarbeitet.
        ''' </summary>
        Private Shared Sub AddMdePosRef(mdePos As belnetor.OfficeLine.Wawi.MDE.MdeBelegPosition, mdePosRefAdd As belnetor.OfficeLine.Wawi.MDE.MdePositionReferenz, mitMenge As Boolean)
            Try

                If mitMenge Then
                    With mdePos
                        .MengeBasis += mdePosRefAdd.MengeBasis
                        .Menge = .ConvertBasisMenge(.MengeBasis, .MengeArt)
                        .MengeVerarbeitet += mdePosRefAdd.MengeVerarbeitet
                    End With
                End If

                Dim mdePosRef = mdePos.addMdePositionReferenz()
                mdePosRef.CopyValues(mdePosRefAdd, True, True)

            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Undoes a reference on a position. If the given object itself belongs to
        ''' mdePos.MdePosReferenzen, it is removed whole. Otherwise its charges, serials and pallets
        ''' are taken out of whichever references of the position hold matching entries. Entries
        ''' that cannot be found are only logged and never raise an error.
        ''' </summary>
        Private Shared Sub SubstractMdePosRef(mdePos As belnetor.OfficeLine.Wawi.MDE.MdeBelegPosition, mdePosRefSubst As belnetor.OfficeLine.Wawi.MDE.MdePositionReferenz, mitMenge As Boolean)
            Try

                ' Position totals are lowered before any lookup, so they change even when nothing
                ' matching is found further down.
                If mitMenge Then
                    With mdePos
                        .MengeBasis -= mdePosRefSubst.MengeBasis
                        .Menge = .ConvertBasisMenge(.MengeBasis, .MengeArt)
                        .MengeVerarbeitet -= mdePosRefSubst.MengeVerarbeitet
                    End With
                End If

                Dim removed As Boolean = False

                For i As Integer = 0 To mdePos.MdePosReferenzen.Count - 1

                    Dim mdePosRef1 = mdePos.MdePosReferenzen(i)

                    ' Uses reference identity, not equal values, so a separate object with the
                    ' same contents falls through to the per-entry subtraction below. RemoveAt is
                    ' followed at once by Exit For, so the indexed loop never runs past the
                    ' changed list.
                    If Object.ReferenceEquals(mdePosRef1, mdePosRefSubst) Then

                        mdePos.MdePosReferenzen.RemoveAt(i)
                        removed = True
                        Exit For

                    End If

                Next

                ' A reference removed whole takes its charges, serials and pallets with it, so no
                ' per-entry subtraction is needed.
                If removed Then Exit Sub

                If mdePosRefSubst.MdePosRefChargen.Any Then

                    removed = False

                    For Each mdePosRefCh In mdePosRefSubst.MdePosRefChargen

                        Dim subst As Decimal = 0
                        removed = False

                        ' The position's references are searched in order, and the first one
                        ' holding a matching charge is the one changed.
                        For Each mdePosRef In mdePos.MdePosReferenzen

                            Dim mdePosRefCh1s = mdePosRef.MdePosRefChargen.Where(
                                Function(p)
                                    Return If(p.Charge Is Nothing AndAlso mdePosRefCh.Charge Is Nothing OrElse
                                              p.Charge IsNot Nothing AndAlso mdePosRefCh.Charge IsNot Nothing AndAlso p.Charge = mdePosRefCh.Charge, True, False)
                                End Function).ToList()

                            Dim mdePosRefCh1 = mdePosRefCh1s.Where(Function(p) p.Charge Is Nothing AndAlso mdePosRefCh.Charge Is Nothing OrElse
                                                                   p.Charge IsNot Nothing AndAlso mdePosRefCh.Charge IsNot Nothing AndAlso p.Charge = mdePosRefCh.Charge).FirstOrDefault()

                            ' A charge found with the same key is removed entirely, whatever its
                            ' Menge is compared with the Menge being subtracted.
                            If mdePosRefCh1 IsNot Nothing Then
                                mdePosRef.MdePosRefChargen.Remove(mdePosRefCh1)
                                removed = True
                                Exit For
                            Else
                                For Each mdePosRefCh1 In mdePosRefCh1s
                                    Dim substMenge = mdePosRefCh.Menge - subst
                                    If mdePosRefCh1.Menge >= substMenge Then
                                        mdePosRefCh1.Menge -= substMenge
                                        subst += substMenge
                                    ElseIf mdePosRefCh1.Menge > 0 Then
                                        subst += mdePosRefCh1.Menge
                                        mdePosRefCh1.Menge = 0
                                    End If
                                    If subst >= mdePosRefCh.Menge Then
                                        removed = True
                                        Exit For
                                    End If
                                Next
                                If subst > 0 AndAlso mdePosRefCh1s.Where(Function(p) p.Menge = 0).Any() Then
                                    For Each mdePosRefCh1 In mdePosRefCh1s.Where(Function(p) p.Menge = 0).ToList()
                                        mdePosRef.MdePosRefChargen.Remove(mdePosRefCh1)
                                    Next
                                End If
                            End If

                            If removed Then Exit For

                        Next

                        If removed Then Continue For

                        ' Debug.Print only produces output in DEBUG builds, so in release builds a
                        ' charge that cannot be found leaves no trace.
                        If Not removed Then Debug.Print($"Sustract Charge '{mdePosRefCh.Charge}' fehlgeschlagen, nur Menge '{subst}' von '{mdePosRefCh.Menge}' entfernt")

                    Next

                End If

                If mdePosRefSubst.MdePosRefSeriennummern.Any Then

                    removed = False

                    For Each mdePosRefSn In mdePosRefSubst.MdePosRefSeriennummern

                        removed = False

                        For Each mdePosRef In mdePos.MdePosReferenzen

                            ' Only the first matching serial number in the first reference that
                            ' holds it is removed.
                            Dim mdePosRefSn1 = mdePosRef.MdePosRefSeriennummern.Where(Function(p) p.Seriennummer = mdePosRefSn.Seriennummer).ToList()

                            Dim mdePosRefSn2 = mdePosRefSn1.FirstOrDefault()

                            If mdePosRefSn2 IsNot Nothing Then
                                mdePosRef.MdePosRefSeriennummern.Remove(mdePosRefSn2)
                                removed = True
                                Exit For
                            End If

                        Next

                        If removed Then Continue For

                        ' A serial number missing from every reference is logged like a missing
                        ' charge rather than thrown, unlike the merge, which throws on a
                        ' duplicate.
                        If Not removed Then Debug.Print($"Sustract Seriennummer '{mdePosRefSn.Seriennummer}' fehlgeschlagen")

                    Next

                End If

                If mdePosRefSubst.MdePosRefPaletten.Any Then

                    removed = False

                    For Each mdePosRefPal In mdePosRefSubst.MdePosRefPaletten

                        Dim subst As Decimal = 0
                        removed = False

                        For Each mdePosRef In mdePos.MdePosReferenzen

                            Dim mdePosRefPal1s = mdePosRef.MdePosRefPaletten.Where(
                                Function(p)
                                    ' The candidates are all pallets of this reference with the
                                    ' same StID and ReferenzStID, whatever their Versandeinheit.
                                    Return If(p.StID = mdePosRefPal.StID AndAlso p.ReferenzStID = mdePosRefPal.ReferenzStID, True, False)
                                End Function).ToList()

                            Dim mdePosRefPal1 = mdePosRefPal1s.Where(Function(p) p.StID = mdePosRefPal.StID AndAlso p.ReferenzStID = mdePosRefPal.ReferenzStID AndAlso p.Versandeinheit = mdePosRefPal.Versandeinheit).FirstOrDefault()

                            ' A pallet that also matches on Versandeinheit is removed whole.
                            ' Without such a match, the MengeBasis to subtract is drawn in turn
                            ' from the candidates.
                            If mdePosRefPal1 IsNot Nothing Then
                                mdePosRef.MdePosRefPaletten.Remove(mdePosRefPal1)
                                removed = True
                                Exit For
                            Else
                                ' Draws the MengeBasis greedily. For example, subtracting 8 from
                                ' candidates holding 5 and 6 empties the first (subst becomes 5),
                                ' then takes 3 from the second (leaving 3, subst 8), and that ends
                                ' the search as fulfilled.
                                For Each mdePosRefPal1 In mdePosRefPal1s
                                    Dim substMenge = mdePosRefPal.MengeBasis - subst
                                    If mdePosRefPal1.MengeBasis >= substMenge Then
                                        mdePosRefPal1.MengeBasis -= substMenge
                                        subst += substMenge
                                    ElseIf mdePosRefPal1.MengeBasis > 0 Then
                                        subst += mdePosRefPal1.MengeBasis
                                        mdePosRefPal1.MengeBasis = 0
                                    End If
                                    If subst >= mdePosRefPal.MengeBasis Then
                                        removed = True
                                        Exit For
                                    End If
                                Next
                                ' Candidates drained to zero are dropped, while partly used ones
                                ' stay with their remaining MengeBasis. The subst counter carries
                                ' over to the next reference, so a shortfall can be covered across
                                ' several references.
                                If subst > 0 AndAlso mdePosRefPal1s.Where(Function(p) p.MengeBasis = 0).Any() Then
                                    For Each mdePosRefPal1 In mdePosRefPal1s.Where(Function(p) p.MengeBasis = 0).ToList()
                                        mdePosRef.MdePosRefPaletten.Remove(mdePosRefPal1)
                                    Next
                                End If
                            End If

                            If removed Then Exit For

                        Next

                        If removed Then Continue For

                        ' Reports how much of the pallet's MengeBasis could be taken when the
                        ' candidates of every reference together held less than was requested.
                        If Not removed Then Debug.Print($"Sustract Versandeinheit '{mdePosRefPal.Versandeinheit}' fehlgeschlagen, nur Menge '{subst}' von '{mdePosRefPal.MengeBasis}' entfernt")

                    Next

                End If

            Catch ex As Exception
                Throw
            End Try
        End Sub

    End Class

End Namespace
