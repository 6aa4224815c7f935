' Repairs the storage-location split of a document position so that the base quantities of its
' locations add up to the position's base quantity. It first recomputes each location's quantity,
' then adds a default location if there are none, then tops up or trims the locations until the
' totals match.
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.Shared.FromSage
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

    ''' <summary>
    ''' Only normal positions that are not kit articles (Baukastenartikel) are changed, and a
    ''' missing location collection is created before any other work.
    ''' </summary>
    Private Shared Sub RepairLagerplatzaufteilungMengen(man As Mandant, pos As BelegPosition)

        Try

            If Not pos.Positionstyp = Positionstyp.Normal Then
                Return
            End If

            If pos.Stuecklistentyp = Stuecklistentyp.Baukastenartikel Then
                Return
            End If

            If pos.HatLagerfuehrung = False Then
            End If

            If pos.Lagerplatz Is Nothing Then
                pos.Lagerplatz = New LagerPositionCollection
            End If

            'Performanceverbesserung: alle orinal Mengen kalkulieren
            For Each lpos As LagerPosition In pos.Lagerplatz
                'NICHT aufrunden!!! Rundungsverluste. Lieber Lagermenge/ Lagermaßeinheit der Belegposition > 1 liegen lassen
                lpos.Menge = pos.GetMengenCalculator.GetMenge(lpos.MengeBasis, belnetor.Shared.FromSage.ArtikelMengenart.MengeLager, False)
            Next

            ' With no location present, one location takes the whole base quantity. A handle of
            ' zero or below means no location was found, so the lookup falls back from the
            ' article's main location to GetLagerplatz(man, True), then to GetLagerplatz(man,
            ' False).
            If pos.Lagerplatz.Any = False Then
                'Minimal ohne reservierungen einen gültigen Lagerplatz zuweisen

                Dim lp As New LagerPosition
                'aktuellen Hauptlagerplatz holen
                lp.PlatzHandle = MdeBasicFunctions.GetArtikelHauptlagerplatz(man, pos.Artikelnummer)
                'Fallback
                If lp.PlatzHandle <= 0 Then
                    lp.PlatzHandle = MdeBasicFunctions.GetLagerplatz(man, True)
                End If
                'Fallback
                If lp.PlatzHandle <= 0 Then
                    lp.PlatzHandle = MdeBasicFunctions.GetLagerplatz(man, False)
                End If
                lp.Kurzbezeichnung = LagerHelper.GetLagerkennung(man, lp.PlatzHandle)
                If String.IsNullOrWhiteSpace(lp.Kurzbezeichnung) Then
                    ' "*" serves as both the short name and the collection key when the location
                    ' has no identifier.
                    lp.Kurzbezeichnung = "*"
                End If
                lp.MengeBasis = pos.MengeBasis
                ' A conversion factor of zero is replaced by 1 so the storage quantity is derived
                ' 1:1 from the base quantity.
                If pos.UmrechnungsfaktorLagerME = 0 Then
                    pos.UmrechnungsfaktorLagerME = 1
                End If
                lp.Menge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(lp.MengeBasis, pos.UmrechnungsfaktorLagerME, False, pos.MengeLagerNks, 0)
                pos.Lagerplatz.Add(lp, lp.Kurzbezeichnung)
            End If


            Dim lagerBasis As Decimal = pos.Lagerplatz.Sum(Function(p) p.MengeBasis)

            If lagerBasis = pos.MengeBasis Then
                'Alles OK
                Return
            End If

            If pos.UmrechnungsfaktorLagerME = 0 Then
                pos.UmrechnungsfaktorLagerME = 1
            End If


            ' A shortfall goes entirely to the first location, e.g. a base of 10 with locations 4
            ' and 3 makes the first one 7.
            If lagerBasis < pos.MengeBasis Then
                Dim errPos = pos.Lagerplatz.FirstOrDefault
                If Not errPos Is Nothing Then
                    errPos.MengeBasis += (pos.MengeBasis - lagerBasis)
                    errPos.Menge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(errPos.MengeBasis, pos.UmrechnungsfaktorLagerME, False, pos.MengeLagerNks, 0)
                End If
            Else
                'Reduzieren
                For i = pos.Lagerplatz.Count - 1 To 0 Step -1
                    Dim p = pos.Lagerplatz(i)

                    If pos.Lagerplatz.Sum(Function(p1) p1.MengeBasis) > pos.MengeBasis Then
                        Dim abzurechnen = pos.Lagerplatz.Sum(Function(p1) p1.MengeBasis) - pos.MengeBasis
                        abzurechnen = Math.Min(abzurechnen, p.MengeBasis)
                        If abzurechnen > 0 Then
                            p.MengeBasis -= abzurechnen
                            p.Menge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(p.MengeBasis, pos.UmrechnungsfaktorLagerME, False, pos.MengeLagerNks, 0)
                        End If
                        ' Emptied locations are dropped so no zero-quantity entry remains.
                        If p.MengeBasis <= 0 Then
                            pos.Lagerplatz.Remove(p)
                        End If

                    Else
                        Exit For
                    End If
                Next

            End If

        Catch ex As Exception
            Throw
        End Try


    End Sub

    Public Enum AbfFreigabeModes
        AbfFreigabeModeDefault
        AbfFreigabeModeVersandVk
    End Enum

End Class
