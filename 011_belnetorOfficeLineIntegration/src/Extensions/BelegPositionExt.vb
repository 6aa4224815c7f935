' Extension methods that clear, accumulate and distribute quantities on Beleg positions and their
' parts-list entries. ResetMenge zeroes a position and gives it and its direct parts-list entries
' empty storage-location collections. The AddMenge overloads then book quantities one
' LagerPosition at a time, merging the storage location and adding its quantity, and reject
' Handel-type entries. UpdateVorgangsReferenzen spreads the position's Menge over its process
' references so that no reference level sums above it.
Imports System
Imports System.Runtime.CompilerServices
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Namespace Extensions

    Public Module BelegPositionExt

        ''' <summary>
        ''' Zeroes Menge and MengeBasis, each Verursacher's MengeBasis and each direct Stueckliste
        ''' entry's MengeBasis. Storage locations are replaced by new empty collections rather than
        ''' cleared in place, and nested Stuecklisten below the direct entries are not visited.
        ''' </summary>
        <Extension()>
        Public Sub ResetMenge(ByVal aBelPos As BelegPosition)

            aBelPos.MengeBasis = 0
            aBelPos.Menge = 0

            For Each lVerursacher As BelegPositionVerursacher In aBelPos.VerursacherCollection
                lVerursacher.MengeBasis = 0
            Next

            aBelPos.Lagerplatz = New LagerPositionCollection()

            For Each lStck As BelegStueckliste In aBelPos.Stueckliste
                lStck.MengeBasis = 0
                lStck.Lagerplatz = New LagerPositionCollection()
            Next

        End Sub

        ''' <summary>
        ''' Merges one storage-location booking into the position and adds its Menge and MengeBasis
        ''' to the running totals; for example, two calls with Menge 3 and 2 after ResetMenge leave
        ''' Menge at 5. A Handel-type position throws ArgumentException before anything is changed.
        ''' </summary>
        <Extension()>
        Public Sub AddMenge(ByVal aBelPos As BelegPosition, ByVal lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)

            If aBelPos.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handel Then
                Throw New System.ArgumentException("Stuecklistentyp = Tools.Stuecklistentyp.Handel not Supported")
            End If

            ' Lagerplatz may be Nothing on a position that has not been through ResetMenge, so the
            ' collection is created on first use.
            If aBelPos.Lagerplatz Is Nothing Then
                aBelPos.Lagerplatz = New LagerPositionCollection()
            End If

            LagerPosition.Merge(aBelPos.Lagerplatz, lagerPos)

            aBelPos.MengeBasis += lagerPos.MengeBasis
            aBelPos.Menge += lagerPos.Menge
        End Sub

        ''' <summary>
        ''' Same as the position overload, but only MengeBasis is accumulated on the parts-list
        ''' entry.
        ''' </summary>
        <Extension()>
        Public Sub AddMenge(ByVal aStck As BelegStueckliste, ByVal lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)

            If aStck.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handel Then
                Throw New System.ArgumentException("Stuecklistentyp = Tools.Stuecklistentyp.Handel not Supported")
            End If

            If aStck.Lagerplatz Is Nothing Then
                aStck.Lagerplatz = New LagerPositionCollection()
            End If

            LagerPosition.Merge(aStck.Lagerplatz, lagerPos)

            aStck.MengeBasis += lagerPos.MengeBasis

        End Sub

        ''' <summary>
        ''' Prepare <c>Menge</c> of the Vorgangspositionsreferenzen
        ''' </summary>
        <Extension()>
        Public Sub UpdateVorgangsReferenzen(ByVal aPos As BelegPosition, ByVal belPos As BelegPosition)
            Try
                ' With no references there is nothing to distribute, and the method returns
                ' without change.
                If aPos.VorgangspositionsReferenzen.Count > 0 Then
                    ' For a position with a single reference, every reference first receives the
                    ' full position quantity; the capping loop below then keeps the first at that
                    ' value and reduces any later one at the same level to zero.
                    If aPos.HatMehrereVorgangspositionsReferenzen = False Then
                        For Each vorgangsReferenz As BelegVorgangspositionsReferenz In aPos.VorgangspositionsReferenzen
                            vorgangsReferenz.Menge = aPos.Menge
                            vorgangsReferenz.MengeBasis = aPos.MengeBasis
                        Next
                    End If

                    Dim summeMenge2 As Decimal = 0
                    Dim summeMenge3 As Decimal = 0
                    Dim summeMenge4 As Decimal = 0
                    Dim summeMenge5 As Decimal = 0
                    Dim summeMengeEbene5Up As Decimal = 0

                    ' References are grouped by depth: the first of ReferenzEbene2 to 5 that is
                    ' zero selects the bucket, and references with all levels set share the last
                    ' bucket. Within each bucket the running sum may not exceed aPos.Menge; for
                    ' example, Menge 10 with level-2 references of 6, 7 and 3 becomes 6, 4 and 0.
                    ' Only Menge is capped, and MengeBasis keeps the value it already had.
                    For Each vorgangsReferenz As BelegVorgangspositionsReferenz In aPos.VorgangspositionsReferenzen


                        If vorgangsReferenz.ReferenzEbene2 = 0 Then
                            If (summeMenge2 + vorgangsReferenz.Menge) > aPos.Menge Then
                                vorgangsReferenz.Menge = aPos.Menge - summeMenge2
                            End If
                            summeMenge2 += vorgangsReferenz.Menge
                        ElseIf vorgangsReferenz.ReferenzEbene3 = 0 Then
                            If (summeMenge3 + vorgangsReferenz.Menge) > aPos.Menge Then
                                vorgangsReferenz.Menge = aPos.Menge - summeMenge3
                            End If
                            summeMenge3 += vorgangsReferenz.Menge
                        ElseIf vorgangsReferenz.ReferenzEbene4 = 0 Then
                            If (summeMenge4 + vorgangsReferenz.Menge) > aPos.Menge Then
                                vorgangsReferenz.Menge = aPos.Menge - summeMenge4
                            End If
                            summeMenge4 += vorgangsReferenz.Menge
                        ElseIf vorgangsReferenz.ReferenzEbene5 = 0 Then
                            If (summeMenge5 + vorgangsReferenz.Menge) > aPos.Menge Then
                                vorgangsReferenz.Menge = aPos.Menge - summeMenge5
                            End If
                            summeMenge5 += vorgangsReferenz.Menge
                        ElseIf vorgangsReferenz.ReferenzEbene5 <> 0 Then

                            If (summeMengeEbene5Up + vorgangsReferenz.Menge) > aPos.Menge Then
                                vorgangsReferenz.Menge = aPos.Menge - summeMengeEbene5Up
                            End If

                            summeMengeEbene5Up += vorgangsReferenz.Menge
                        End If
                    Next
                End If
            Catch lEx As Exception
                ' Rethrows the original exception with its stack trace; nothing is handled or
                ' logged here.
                Throw
            End Try

        End Sub

    End Module

End Namespace
