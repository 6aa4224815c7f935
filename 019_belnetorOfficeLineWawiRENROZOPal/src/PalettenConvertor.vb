' Turns pallet positions into stock-location positions, stock-location bookings and production
' feedback records. A pallet position is copied field by field into a LagerPosition, with its
' quantity converted from base units into the stock unit. These positions then feed both the
' booking builder and the production feedback functions. Bookings are built recursively so that
' only positions without sub-positions are booked; all of them go into one caller-supplied
' collection and share one error object. Both feedback functions reject empty and mixed pallets
' and otherwise use only the first position.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports belnetor.OfficeLine.Integration.Paletten

Public Class PalettenConvertor

    ''' <summary>
    ''' Menge is derived from MengeBasis through ArtikelMengen.Transform, using the position's stock
    ''' conversion and decimal places, while MengeBasis is kept unconverted; Kurzbezeichnung stays
    ''' unset when the position has no Mandant.
    ''' </summary>
    Public Shared Function ToLagerPosition(palpos As PalettePosition) As LagerPosition
        ToLagerPosition = New LagerPosition
        With ToLagerPosition
            .PlatzHandle = palpos.ParentPalette.LagerplatzID
            If Not palpos.Mandant Is Nothing Then
                .Kurzbezeichnung = belnetor.OfficeLine.Integration.LagerIntegration.GetLagerplatzKurzbezeichnung(palpos.Mandant, .PlatzHandle)
            End If
            .Menge = ArtikelMengen.Transform(palpos.MengeBasis, palpos.MengeLagerUmrechnung, True, palpos.MengeLagerNks, 0)
            .MengeBasis = palpos.MengeBasis
            .ChargenCollection = palpos.Chargen.ToChargenEintragCollection
            .SeriennummernEintraege = palpos.Seriennummern
        End With
    End Function

    ''' <summary>
    ''' Same mapping as ToLagerPosition, plus article number and variant. Serial numbers are wrapped
    ''' and converted into entry objects here instead of being assigned directly.
    ''' </summary>
    Public Shared Function ToLagerPositionWithArtikelnummer(palpos As PalettePosition) As Integration.LagerPositionWithArtikel
        ToLagerPositionWithArtikelnummer = New Integration.LagerPositionWithArtikel
        With ToLagerPositionWithArtikelnummer
            .PlatzHandle = palpos.ParentPalette.LagerplatzID
            If Not palpos.Mandant Is Nothing Then
                .Kurzbezeichnung = belnetor.OfficeLine.Integration.LagerIntegration.GetLagerplatzKurzbezeichnung(palpos.Mandant, .PlatzHandle)
            End If
            .MengeBasis = palpos.MengeBasis
            .Menge = ArtikelMengen.Transform(palpos.MengeBasis, palpos.MengeLagerUmrechnung, True, palpos.MengeLagerNks, 0)
            .ChargenCollection = palpos.Chargen.ToChargenEintragCollection
            .SeriennummernEintraege = New belnetor.OfficeLine.Integration.SeriennummernCollection(palpos.Seriennummern).ToSeriennummernEintragCollection
            .Artikelnummer = palpos.Artikelnummer
            .AuspraegungId = palpos.AuspraegungID
        End With
    End Function

    ''' <summary>
    ''' The CType cast throws if the passed object is not a PalettePosition.
    ''' </summary>
    Public Shared Function ToLagerPositionWithArtikelnummer(ByVal palpos As Integration.Paletten.IPalettePosition) As Integration.LagerPositionWithArtikel
        Dim m_palpos As PalettePosition = CType(palpos, PalettePosition)
        Return ToLagerPositionWithArtikelnummer(m_palpos)
    End Function

    ''' <summary>
    ''' Books a position's sub-positions instead of the position itself whenever it has any. Either
    ''' branch returns true only if the error object holds no errors, so errors already present when
    ''' it is passed in also make the result false.
    ''' </summary>
    Public Shared Function ToLagerPlatzBuchungen(ByVal man As Mandant, ByVal lagerplatzBuchungCollection As LagerplatzBuchungCollection, ByVal palpos As PalettePosition,
                                           ByVal lagerbewegungsart As String, ByVal referenz As String, ZielLagerPlatzId As Integer,
                                           ByVal errors As ApplicationStateInfo) As Boolean

        Dim lagerplatzBuchung As belnetor.OfficeLine.Integration.belnetorLagerplatzBuchung = New Integration.belnetorLagerplatzBuchung(man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)

        ' A fresh error object is only local to this call, but the recursive calls below receive
        ' it, so every sub-position reports into the same object.
        If errors Is Nothing Then errors = New ApplicationStateInfo

        Dim strMessage As String

        If palpos.SubPositionen.Count > 0 Then

            For Each spalpos As PalettePosition In palpos.SubPositionen
                ' The recursive result is ignored; success is judged afterwards from the shared
                ' error count.
                ToLagerPlatzBuchungen(man, lagerplatzBuchungCollection, spalpos, lagerbewegungsart, referenz, ZielLagerPlatzId, errors)
            Next

            Return errors.NumberOfErrors = 0

        Else

            lagerplatzBuchung = Integration.BasicFunctions.CreateLagerPlatzBuchung(man, palpos.Artikelnummer, palpos.AuspraegungID, ToLagerPosition(palpos),
                                                                                   lagerbewegungsart, referenz, palpos.ParentPalette.LagerplatzID, ZielLagerPlatzId)

            ' Keeps the source pallet position on the booking's bag under "PalettePosition" so
            ' later handlers of the booking can reach it.
            lagerplatzBuchung.Bag.ObjectValues("PalettePosition") = palpos
            lagerplatzBuchung.Zugangskennung = ""

            Dim lf As New LagerFunctions(man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)
            Dim strEntnahmeverfahren As String = lf.Entnahmeverfahren(palpos.Artikelnummer)

            ' Any article with a non-empty Entnahmeverfahren is rejected. The message depends on
            ' whether the movement type is an inbound movement, and is then embedded in the error
            ' text together with the position's STID.
            If String.IsNullOrEmpty(strEntnahmeverfahren) Then
            Else
                If lagerplatzBuchung.Lagerbewegungsart.IstZugang Then
                    strMessage = My.Resources.Resources.ErrorLagerbuchungFLIFOArtikelOhneZugangskennung
                Else
                    strMessage = ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.Resources.ErrorPaletteLagerbuchungFLIFOArtikelNichtZulaessig)
                End If
                strMessage = ReplaceBezRueckverfolgbarkeitPlatzhalter(man, Renlarex.Core.Tools.StringHelper.ReplaceParameters(Constants.LoadResString(1110), palpos.STID, strMessage))
                errors.AppendError((5005), strMessage)
                ' Returns before the booking is added, but bookings already added for earlier
                ' positions remain in the collection.
                Return False
            End If

            ' A new GUID per booking keeps collection keys unique even for repeated articles.
            lagerplatzBuchung.CollectionKey = Guid.NewGuid.ToString
            lagerplatzBuchung.MeldungsText = String.Format("{0}: {1}", ReplaceBezRueckverfolgbarkeitPlatzhalter(man, "$PaletteLang$"), palpos.ParentPalette.ToString)
            lagerplatzBuchungCollection.Add(lagerplatzBuchung)

            Return errors.NumberOfErrors = 0

        End If


    End Function

    ''' <summary>
    ''' Uses And rather than AndAlso, so every position is still processed after a failure; a pallet
    ''' without positions yields True.
    ''' </summary>
    Public Shared Function ToLagerPlatzBuchungen(ByVal man As Mandant, ByVal lagerplatzBuchungCollection As LagerplatzBuchungCollection, ByVal palette As Palette,
                                           ByVal lagerbewegungsart As String, ByVal referenz As String, ZielLagerPlatzId As Integer,
                                           ByVal errors As ApplicationStateInfo) As Boolean

        ToLagerPlatzBuchungen = True

        For Each pos As PalettePosition In palette.Positionen
            ToLagerPlatzBuchungen = ToLagerPlatzBuchungen And ToLagerPlatzBuchungen(man, lagerplatzBuchungCollection, pos, lagerbewegungsart, referenz, ZielLagerPlatzId, errors)
        Next

    End Function

    ''' <summary>
    ''' Empty and mixed pallets only record error 25020 and fall through, so the function then
    ''' returns its default value, Nothing.
    ''' </summary>
    Public Shared Function ToPPSFertigmeldung(man As Mandant, palette As belnetor.OfficeLine.Integration.Paletten.IPalette, faBelID As Integer, errors As ApplicationStateInfo) As Rueckmeldung

        If errors Is Nothing Then errors = New ApplicationStateInfo

        If palette.Positionen.Count = 0 Then

            Dim m As String = ReplaceBezRueckverfolgbarkeitPlatzhalter(man, String.Format(My.Resources.Resources.ErrorInvalidEmptyPalette, BasicFunctions.FormatVersandeinheit(man, palette.Versandeinheit)))
            errors.AppendError((25020), m)

        ElseIf palette.IstMischpalette Then
            Dim m As String = ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.Resources.ErrorMischpaletteNotAllowed)
            ' The mixed-pallet message is embedded into the pallet message along with the
            ' formatted shipping unit, and placeholders are replaced again on the combined text.
            m = ReplaceBezRueckverfolgbarkeitPlatzhalter(man, String.Format(My.Resources.Resources.MessagePalette, BasicFunctions.FormatVersandeinheit(man, palette.Versandeinheit), m))
            errors.AppendError((25020), m)

        Else

            ' Only the first position is used; since mixed pallets are rejected above, the
            ' remaining positions are not read here.
            Dim fm As Rueckmeldung = belnetor.OfficeLine.Integration.PPSIntegration.GetRueckmeldung(man, faBelID, AuftragRueckmeldungsart.Fertigmeldung, ToLagerPositionWithArtikelnummer(palette.Positionen(0)), errors)
            ' The creation date of the feedback is overwritten with the pallet's production date.
            fm.DatumErstellt = palette.Herstellungsdatum

            Return fm

        End If

    End Function

    ''' <summary>
    ''' Performs the same checks as ToPPSFertigmeldung, but returns Nothing explicitly and passes
    ''' the sub-assembly flag and target location through unchanged.
    ''' </summary>
    Public Shared Function ToPPSGesamtfertigmeldung(ByVal man As Mandant, palette As Palette, ByVal faBelID As Integer,
                                                    ByVal errors As ApplicationStateInfo, Optional mitUnterbaugruppen As Boolean = False, Optional zielLagerplatzID As Integer = 0) As GesamtRueckmeldung

        Try
            If errors Is Nothing Then errors = New ApplicationStateInfo

            If palette.Positionen.Count = 0 Then

                Dim m As String = ReplaceBezRueckverfolgbarkeitPlatzhalter(man, String.Format(My.Resources.Resources.ErrorInvalidEmptyPalette, BasicFunctions.FormatVersandeinheit(man, palette.Versandeinheit)))
                errors.AppendError((25020), m)
                Return Nothing

            ElseIf palette.IstMischpalette Then
                Dim m As String = ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.Resources.ErrorMischpaletteNotAllowed)
                m = ReplaceBezRueckverfolgbarkeitPlatzhalter(man, String.Format(My.Resources.Resources.MessagePalette, BasicFunctions.FormatVersandeinheit(man, palette.Versandeinheit), m))
                errors.AppendError((25020), m)
                Return Nothing

            Else

                Return belnetor.OfficeLine.Integration.PPSIntegration.PPSGesamtfertigmeldung(man, faBelID, ToLagerPositionWithArtikelnummer(palette.Positionen(0)), errors, mitUnterbaugruppen, zielLagerplatzID)

            End If
        Catch ex As Exception
            ' Any exception is logged into the error object instead of propagating, so callers
            ' must check for Nothing and inspect errors.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, errors)
            Return Nothing
        End Try

    End Function

End Class
