' Own missing logic: the part of PalettenImporter (declared Partial, its other part missing) that builds the pallet
' position of a staging row from the position lookups of the first part.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Namespace BusinessLogic
    Partial Public Class PalettenImporter

        ''' <summary>
        ''' Adds the position of the current staging row to pal through palManager: the article (number or EAN), the
        ''' quantity in its kind (quantity and unit, else trade units), the batch with its expiry date and the serial
        ''' number. Nothing when no article is found; a row without quantity throws.
        ''' </summary>
        Private Function CreatePalettePos(pal As IPalette, palManager As IPalettenManagerImport) As IPalettePosition
            Dim artikelnummer As New NullableString
            Dim auspraegungId As Nullable(Of Int32)
            If Not LookupPalettePosArtikelnummer(artikelnummer, auspraegungId) Then
                Return Nothing
            End If

            Dim menge As Decimal?
            Dim mengeneinheit As New NullableString
            Dim mengenart As Nullable(Of ArtikelMengenart)
            If Not LookupPalettePosMengeHandelseinheiten(menge, mengeneinheit, mengenart, artikelnummer.Value) Then
                Throw New OfficeLineException(25020, "Menge und/oder Mengeneinheit nicht gesetzt")
            End If

            Dim charge As New NullableString
            Dim verfallsdatum As Nullable(Of Date)
            Dim seriennummer As New NullableString
            LookupPalettePosChargeSeriennummer(charge, verfallsdatum, seriennummer)

            Dim artikel As New ArtikelHelperOL(Mandant, artikelnummer.Value, auspraegungId.Value, Errors)
            Dim lagerPos As New LagerPosition With {.Menge = menge.Value, .MengeBasis = artikel.GetMengeBasis(menge.Value, mengenart.Value)}
            If charge.HasValue Then
                lagerPos.ChargenCollection.Add(New ChargenEintrag With {.Charge = charge.Value, .Menge = lagerPos.MengeBasis, .Verfallsdatum = verfallsdatum})
            End If
            If seriennummer.HasValue Then
                lagerPos.SeriennummernEintraege.Add(New SeriennummernEintrag With {.Seriennummer = seriennummer.Value})
            End If

            Dim palPos As IPalettePosition = palManager.AddPosition2Palette(pal, artikelnummer.Value, auspraegungId.Value)
            palPos.SetMenge(lagerPos, Nothing)
            Return palPos
        End Function

    End Class
End Namespace
