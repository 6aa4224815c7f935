' Collapses repeated goods lines of imported mobile-data documents, so that lines carrying the
' same batch or serial-number references end up as one position. MdePositionenZusammenfassen walks
' each qualifying MdeBeleg and compares each goods position with the positions directly after it.
' For that it uses MdePosEquals, which hands references to MdePosRefEquals and pallets to
' MdePosRefPalEquals. Equal positions are folded into the first one through MergeMdePos. Positions
' to drop are only collected during the scan and are removed from MdePositionenAll afterwards. The
' helpers rethrow errors, so logging happens only in the public method's handler.
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.MDE.MdeEnum
Imports belnetor.OfficeLine.Wawi.MDE.XmlTest
Imports belnetor.OfficeLine.Wawi.UI.Belege.Helper.TraceLog
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Namespace BusinessLogic
Partial Public Class BelegImporter
    Inherits belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic.ImporterBase

#Region "Zusammenfassung von MdePos"
    ''' <summary>
    ''' Works on the documents already held in MdeBelege and changes their position lists in place;
    ''' it returns nothing and reports failures only through the log.
    ''' </summary>
    Public Sub MdePositionenZusammenfassen()
        Dim mobilDatenErfassungRefArtBasis As Boolean = False
        Try
            ' A document is processed only if at least one position has a reference carrying
            ' batches or serial numbers; documents whose references have neither, or that have no
            ' references, are left untouched.
            For Each mdeBeleg As MdeBeleg In MdeBelege.Values.Where( _
                Function(p)
                    If p.MdePositionenAll.Any Then
                        If p.MdePositionenAll.Where( _
                            Function(r)
                                Return r.MdePosReferenzen.Any
                            End Function).Any Then

                            If p.MdePositionenAll.Where( _
                                Function(r)
                                    Return r.MdePosReferenzen.Where( _
                                        Function(s)
                                            Return s.Chargen.Any
                                        End Function).Any
                                End Function).Any Then Return True

                            If p.MdePositionenAll.Where( _
                                Function(r)
                                    Return r.MdePosReferenzen.Where( _
                                        Function(s)
                                            Return s.Seriennummern.Any
                                        End Function).Any
                                End Function).Any Then Return True

                            Return False
                        End If
                    End If
                    Return False
                End Function)

                ' Removal is deferred until after the index loop, because removing inside it would
                ' shift later positions onto indices already visited and leave the fixed loop
                ' bound past the end of the list.
                Dim removeTemp As IList(Of MdeBelegPosition) = New List(Of MdeBelegPosition)
                Dim RemoveTemp_RefPal As IList(Of MdePositionReferenz) = New List(Of MdePositionReferenz)

                ' The bound is fixed when the loop starts, and i is moved forward from inside the
                ' loop to skip positions the inner loop has already handled.
                For i = 0 To mdeBeleg.MdePositionenAll.Count - 1
                    Dim mdePos As MdeBelegPosition = mdeBeleg.MdePositionenAll(i)
                    ' Only goods positions take part; positions of other types stay exactly where
                    ' they are.
                    If mdePos.lPosType <> aoMdePositionsTypen.ALI_KZ_WARENPOS Then Continue For
                    ' A position already folded into an earlier one must not become the target of
                    ' another merge.
                    If removeTemp.Contains(mdePos) Then Continue For
                    ' A start position needs a reference with a non-zero base quantity plus
                    ' batches or serial numbers; references with zero quantity do not count.
                    If Not mdePos.MdePosReferenzen.Where( _
                        Function(r)
                            Return r.MengeBasis <> 0 _
                                AndAlso (r.Chargen.Any OrElse r.Seriennummern.Any)
                        End Function).Any Then Continue For

                    ' j keeps the last inner index after the loop and stays 0 when i is already
                    ' the last position. If the inner loop runs to its end without exiting, i is
                    ' still below j - 1 and is set to j, which ends the outer scan. After an early
                    ' exit, i is already j - 1.
                    Dim j As Integer = 0
                    ' Only the positions directly after mdePos are compared, and the run stops at
                    ' the first one that does not match, so only consecutive equal positions
                    ' merge. Example: P0 equals P1 but not P2. P1 is merged into P0, then at j=2
                    ' the run ends with i=1, and the outer Next resumes at P2.
                    For jj As Integer = i + 1 To mdeBeleg.MdePositionenAll.Count - 1
                        j = jj
                        Dim mdePosA As MdeBelegPosition = mdeBeleg.MdePositionenAll(j)

                        ' A following position without a quantity-bearing batch or serial
                        ' reference ends the run; i = j - 1 makes the outer Next continue at
                        ' exactly that position.
                        If Not mdePosA.MdePosReferenzen.Where( _
                            Function(r)
                                Return r.MengeBasis <> 0 _
                                    AndAlso (r.Chargen.Any OrElse r.Seriennummern.Any)
                            End Function).Any Then
                            'Tiefere Positionen mit Chargen-Seriennr. gibt's nicht mehr
                            i = j - 1 'Wieder ganz zum Anfang
                            Exit For 'for j
                        End If

                        ' All header fields plus the reference and pallet keys must agree.
                        ' Quantities and totals are not compared, because they are what
                        ' MergeMdePos adds up.
                        If MdePosEquals(mdePos, mdePosA, True, True) Then
                            'Exakt gleiche Positionen mit Chargen/Seriennummern
                            MergeMdePos(mdePos, mdePosA)
                            ' mdePosA stays in the list until the final removal; later outer
                            ' iterations skip it through the removeTemp check.
                            removeTemp.Add(mdePosA)


                        ElseIf mobilDatenErfassungRefArtBasis And MdePosEquals(mdePos, mdePosA, False, True) Then
                            'Mengenmäßig gleiche Positionen mit Chargen/Seriennummern bei Belegen, die keinen Aufschlag möglich machen.

                            'Temporär alle Chargen/Seriennummern ergänzen
                            For k = mdePosA.MdePosReferenzen.Count - 1 To 0 Step -1
                                ' Each reference of mdePosA is matched against mdePos first by
                                ' keys with pallets, then by keys alone, and merged into the first
                                ' match; an unmatched reference is added to mdePos instead.
                                Dim mdePosRefA As MdePositionReferenz = mdePosA.MdePosReferenzen(k)

                                Dim FoundA As Boolean = False
                                For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                                    If MdePosRefEquals(mdePosRef, mdePosRefA, True, True) Then
                                        MergeMdePosRef(mdePosRef, mdePosRefA, True)
                                        RemoveTemp_RefPal.Add(mdePosRefA)
                                        FoundA = True

                                    ElseIf MdePosRefEquals(mdePosRef, mdePosRefA, False, True) Then
                                        MergeMdePosRef(mdePosRef, mdePosRefA, True)
                                        RemoveTemp_RefPal.Add(mdePosRefA)
                                        FoundA = True
                                    End If

                                    ' Only the first matching reference of mdePos receives
                                    ' mdePosA's reference.
                                    If FoundA Then Exit For
                                Next

                                ' Without a match, the reference is moved over: it is added to
                                ' mdePos and taken off mdePosA.
                                If Not FoundA Then
                                    AddMdePosRef(mdePos, mdePosRefA, True)
                                    SubstractMdePosRef(mdePosA, mdePosRefA, True)
                                End If

                                'Nachweis des MdePosRef von mdePosA fliegt in jedem Fall raus
                                removeTemp.Add(mdePosA)
                            Next

                        Else
                            'Keine Chargen mehr zum Addieren nach einem Beleg-Obj.
                            'Deshalb den schon gesplitteten Datensatz gleich wieder rueckabwickeln
                            i = j - 1 'Wieder ganz zum Anfang
                            ' A following position that is not equal ends the run the same way,
                            ' and the outer scan resumes at that position.
                            Exit For 'for j
                        End If
                    Next

                    'Wenn die Schleife durchläuft, muss alles erledigt sein im Sinne
                    'von letzter Datensatz braucht nur noch gesetzt zu werden
                    If i < j - 1 Then i = j
                Next

                'Alle stehengebliebenen Add_MdePos werfen wir jetzt endgültig in den Papierkorb
                For Each MdePos In removeTemp
                    ' Merged quantities and amounts already live in the surviving position, so the
                    ' queued positions can be dropped from the document.
                    mdeBeleg.MdePositionenAll.Remove(MdePos)
                Next

                'Alle MdeRef-Datensätze rausschmeissen
                removeTemp.Clear()
                RemoveTemp_RefPal.Clear()
            Next 'Beleg

        Catch ex As Exception
            ' The exception is logged and not rethrown. Processing of all remaining documents
            ' stops, and positions queued for removal in the current document stay in its list.
            Log.ErrorFormat("[{0}] {1}: {2}", LogName, "MdePositionenZusammenfassen", ex.Message)
            LogError("[{0}] {1}: {2}", LogName, "MdePositionenZusammenfassen", ex.Message)
            LogException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Compares two positions field by field and stops at the first mismatch. deep adds a reference
    ''' comparison, passing subKeysOnly on as the keysOnly flag. MengeBasis, Menge, Gesamtpreis and
    ''' Rabattbetrag are not compared, so positions that differ only in amount count as equal.
    ''' </summary>
    Private Shared Function MdePosEquals( _
            ByVal mdePos As MdeBelegPosition, _
            ByVal mdePosA As MdeBelegPosition, _
            ByVal deep As Boolean, _
            ByVal subKeysOnly As Boolean) _
            As Boolean
        Try
            Dim Result As Boolean

            Result = True
            If Result Then Result = mdePosA.Artikelnummer = mdePos.Artikelnummer
            If Result Then Result = mdePosA.AuspraegungID = mdePos.AuspraegungID
            If Result Then Result = mdePosA.Bezeichnung1 = mdePos.Bezeichnung1
            If Result Then Result = mdePosA.Bezeichnung2 = mdePos.Bezeichnung2
            If Result Then Result = mdePosA.Chargenpflicht = mdePos.Chargenpflicht

            If Result Then Result = mdePosA.EANNummer = mdePos.EANNummer
            If Result Then Result = mdePosA.Einzelpreis = mdePos.Einzelpreis
            If Result Then Result = mdePosA.FarbeID = mdePos.FarbeID
            If Result Then Result = mdePosA.HerkunftsLPKennung = mdePos.HerkunftsLPKennung
            If Result Then Result = mdePosA.IstEinzelpreisManuell = mdePos.IstEinzelpreisManuell
            If Result Then _
                       Result = mdePosA.IstErsatzartikel = mdePos.IstErsatzartikel
            If Result Then Result = mdePosA.Ladungstraeger = mdePos.Ladungstraeger
            If Result Then Result = mdePosA.LagerplatzID = mdePos.LagerplatzID
            If Result Then Result = mdePosA.lPosType = mdePos.lPosType
            If Result Then Result = mdePosA.Memo = mdePos.Memo
            If Result Then Result = mdePosA.MengeArt = mdePos.MengeArt
            If Result Then _
                       Result = mdePosA.MengeBasisEinheit = mdePos.MengeBasisEinheit
            If Result Then Result = mdePosA.MengeFaktor = mdePos.MengeFaktor
            If Result Then Result = mdePosA.Mengeneinheit = mdePos.Mengeneinheit

            If Result Then Result = mdePosA.MengeEKEinheit = mdePos.MengeEKEinheit
            If Result Then Result = mdePosA.MengeVKEinheit = mdePos.MengeVKEinheit
            If Result Then Result = mdePosA.MengeVPEinheit = mdePos.MengeVPEinheit

            If Result Then _
                       Result = _
                       mdePosA.Nachweispflicht = mdePos.Nachweispflicht
            If Result Then Result = mdePosA.Rabatt = mdePos.Rabatt
            If Result Then _
                        Result = mdePosA.StuecklistenTyp = mdePos.StuecklistenTyp
            If Result Then _
                           Result = mdePosA.UmrechnungsfaktorEK = mdePos.UmrechnungsfaktorEK
            If Result Then _
                           Result = mdePosA.UmrechnungsfaktorLME = mdePos.UmrechnungsfaktorLME
            If Result Then _
                           Result = mdePosA.UmrechnungsfaktorVK = mdePos.UmrechnungsfaktorVK
            If Result Then _
                           Result = _
                           mdePosA.UmrechnungsfaktorVPVK = mdePos.UmrechnungsfaktorVPVK

            ' Without deep, the header fields decide on their own; the quantity-only branch of
            ' MdePositionenZusammenfassen calls it this way.
            If Not deep Then Return Result
            If Result Then
                ' Every reference of one position must have an equal reference in the other.
                ' With no references on either side, the header comparison alone decides.
                For Each mdePosRef In mdePos.MdePosReferenzen
                    Dim refGefunden As Boolean = False
                    For Each mdePosRefA As MdePositionReferenz In mdePosA.MdePosReferenzen
                        If MdePosRefEquals(mdePosRefA, mdePosRef, deep, subKeysOnly) Then
                            refGefunden = True
                            Exit For
                        End If
                    Next
                    ' The check runs one way only: references of mdePosA without a counterpart in
                    ' mdePos do not affect the result, and an empty reference list on mdePosA
                    ' accepts any references on mdePos.
                    Result = refGefunden OrElse mdePosA.MdePosReferenzen.Count = 0
                    If Not Result Then Exit For
                Next
            End If

            Return Result

        Catch ex As Exception
            ' The bare Throw keeps the original stack trace, and the exception reaches the logging
            ' handler of MdePositionenZusammenfassen.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' ReferenzBelPosId and ReferenzBelPosStId are always compared. keysOnly skips the cost,
    ''' delivery and reference-document fields, and deep adds the pallet check. Batches and serial
    ''' numbers themselves are not compared here.
    ''' </summary>
    Private Shared Function MdePosRefEquals( _
            ByVal mdePosRef As MdePositionReferenz, _
            ByVal mdePosRefA As MdePositionReferenz, _
            ByVal deep As Boolean, _
            ByVal keysOnly As Boolean) As Boolean

        Try
            Dim Result As Boolean

            Result = True
            If Result Then Result = mdePosRefA.ReferenzBelPosId = mdePosRef.ReferenzBelPosId
            If Result Then _
               Result = mdePosRefA.ReferenzBelPosStId = mdePosRef.ReferenzBelPosStId

            If Not keysOnly Then

                If Result Then
                    Result = mdePosRefA.Kostenstelle = mdePosRef.Kostenstelle
                End If
                If Result Then
                    Result = mdePosRefA.Kostentraeger = mdePosRef.Kostentraeger
                End If
                If Result Then
                    Result = mdePosRefA.Liefertermin = mdePosRef.Liefertermin
                End If
                If Result Then
                    Result = mdePosRefA.ReferenzBelId = mdePosRef.ReferenzBelId
                End If
                If Result Then
                    Result = mdePosRefA.Referenznummer = mdePosRef.Referenznummer
                End If
                If Result Then
                    Result = mdePosRefA.ReferenzTyp = mdePosRef.ReferenzTyp
                End If
                If Result Then Result = mdePosRefA.Typ = mdePosRef.Typ
                If Result Then
                    Result = mdePosRefA.VorPosId = mdePosRef.VorPosId
                End If
            End If

            ' A deep comparison also requires the same pallet count and, for every pallet, a
            ' pallet with matching keys in the other list.
            If Not deep Then Return Result

            ' Equal counts plus the one-way search below require each pallet of mdePosRef to have
            ' a key match in mdePosRefA; two pallets may match the same pallet in the other list.
            If Result Then Result = _
               mdePosRef.CountPaletten = mdePosRefA.CountPaletten
            If Result Then
                For Each mdePosRefPal In mdePosRef.MdePosRefPaletten
                    Dim palGefunden As Boolean = False
                    For Each mdePosRefPalA As MdePositionRefPal In mdePosRefA.MdePosRefPaletten
                        If MdePosRefPalEquals(mdePosRefPal, mdePosRefPalA, keysOnly) Then
                            palGefunden = True
                            Exit For
                        End If
                    Next
                    ' A reference without pallets passes this loop as soon as the counts agree.
                    Result = palGefunden
                    If Not Result Then Exit For
                Next
            End If

            Return Result

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Versandeinheit and Belegjahr form the pallet key. The dimension and scan fields count only
    ''' when keysOnly is False, and no call chain in this file passes False.
    ''' </summary>
    Private Shared Function MdePosRefPalEquals( _
            ByVal mdePosRefPal As MdePositionRefPal, _
            ByVal mdePosRefPalA As MdePositionRefPal, _
            ByVal keysOnly As Boolean) As Boolean

        Try
            Dim Result As Boolean = True
            If Result Then _
                 Result = _
                 mdePosRefPalA.Versandeinheit = mdePosRefPal.Versandeinheit
            If Result Then _
                Result = mdePosRefPalA.Belegjahr = mdePosRefPal.Belegjahr

            ' A key mismatch returns before keysOnly is looked at, so keysOnly only decides about
            ' the extra fields.
            If Not Result Then Return Result
            If keysOnly Then Return Result

            If Result Then Result = mdePosRefPalA.AnzahlIEKartonProLage = mdePosRefPal.AnzahlIEKartonProLage
            If Result Then Result = mdePosRefPalA.Breite = mdePosRefPal.Breite
            If Result Then Result = mdePosRefPalA.Laenge = mdePosRefPal.Laenge
            If Result Then Result = mdePosRefPalA.GescanntMitBelegJahr = mdePosRefPal.GescanntMitBelegJahr
            If Result Then _
                Result = mdePosRefPalA.GescanntMitVersandeinheit = mdePosRefPal.GescanntMitVersandeinheit

            Return Result

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Folds mdePosAdd into mdePos. The amounts are summed, and each reference of mdePosAdd either
    ''' merges into a reference of mdePos with the same keys and pallets or is added as a new
    ''' reference. In both cases it is subtracted from mdePosAdd, which the caller then drops.
    ''' </summary>
    Private Shared Sub MergeMdePos(ByVal mdePos As MdeBelegPosition, ByVal mdePosAdd As MdeBelegPosition)
        Try
            mdePos.MengeBasis += mdePosAdd.MengeBasis
            ' Menge is recomputed from the summed base quantity rather than summed directly, so it
            ' stays in the unit given by MengeArt. For example, base quantities 12 and 12 give
            ' MengeBasis 24, which ConvertBasisMenge turns into the Menge for that unit.
            mdePos.Menge = mdePos.ConvertBasisMenge( _
                mdePos.MengeBasis, _
                CType(mdePos.MengeArt, Renlarex.OfficeLine.Engine.ArtikelMengenart) _
                )
            ' MengeVerarbeitet, Rabattbetrag and Gesamtpreis are plain sums of both positions,
            ' with no recomputation from unit price.
            mdePos.MengeVerarbeitet += mdePosAdd.MengeVerarbeitet
            mdePos.Rabattbetrag += mdePosAdd.Rabattbetrag
            mdePos.Gesamtpreis += mdePosAdd.Gesamtpreis

            ' Both reference lists are walked from the end, so the indices stay valid if
            ' SubstractMdePosRef or AddMdePosRef change the list lengths during the walk.
            For k As Integer = mdePosAdd.MdePosReferenzen.Count - 1 To 0 Step -1
                Dim mdePosRefAddK As MdePositionReferenz = mdePosAdd.MdePosReferenzen(k)
                Dim found As Boolean = False

                For i As Integer = mdePos.MdePosReferenzen.Count - 1 To 0 Step -1
                    Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen(i)

                    ' A match on keys and pallets merges the reference amounts, passing False as
                    ' the flag, whereas the quantity-only branch of the caller passes True.
                    If MdePosRefEquals(mdePosRef, mdePosRefAddK, True, True) Then
                        MergeMdePosRef(mdePosRef, mdePosRefAddK, False)
                        SubstractMdePosRef(mdePosAdd, mdePosRefAddK, True)
                        found = True
                        Exit For

                    ElseIf MdePosRefEquals(mdePosRef, mdePosRefAddK, False, True) Then
                        '----------------------------------------------------------
                        'Einfache mengenmäßige Summierung geht hiernicht weil ohne
                        'Berücksichtigung der Chargen/Seriennummern.
                        '----------------------------------------------------------
                        Debug.Print(String.Format("MDE-PosRef '{0}' mengenmaessig bedingt zusammenfassbar", mdePosRefAddK.ToString))
                    End If
                Next

                ' A reference whose keys match only when pallets are ignored is not merged; like a
                ' reference with no match at all, it is added to mdePos as a separate entry.
                If Not found Then
                    AddMdePosRef(mdePos, mdePosRefAddK, False)
                    SubstractMdePosRef(mdePosAdd, mdePosRefAddK, True)
                End If
            Next

        Catch ex As Exception
            Throw
        End Try

    End Sub
#End Region


End Class
End Namespace
