' Helpers for MDE documents that deal with PPS daily orders (Tagesaufträge) and pallet storage
' locations. GetTagesauftragCharge finds a charge in one of two ways: it joins the booked material
' charges of the resource list, or it reads the charge from an open daily order whose user fields
' match the creation and expiry dates. createTagesauftrag writes exactly those user fields, so
' orders it creates are what the lookup finds later. getMinVerfallsdatumFromMdeStueckliste walks
' the BOM recursively for the earliest expiry date, and PalettenLagerplatzAktualisieren moves
' positions onto the storage location of their booked pallets. All methods use the shared _man and
' Errors, and most log failures into Errors and return a fallback instead of throwing.
Option Explicit On
Option Strict On

Imports NLog
Imports System.Diagnostics
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.DateTimeHelper
Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Ressourcenliste
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Chargen

Partial Public Class MdeBelegHelper

#Region "Private Fields"

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Ermittelt die Charge für einen PPS-Tagesauftrag: bei Artikeln mit Materialcharge aus der Stückliste,
    ''' sonst aus einem vorhandenen Tagesauftrag mit gleichem Anlage- und Verfallsdatum.
    ''' </summary>
    Private Function GetTagesauftragCharge(ByVal mdePos As MdeBelegPosition, ByVal mdeAnlageDatum As Date, ByVal mdeAnlageVerfallsdatum As Date) As String
        Dim sql As StringBuilder, sqlF As StringBuilder
        Dim reader As IGenericReader = Nothing
        Dim readCharge As String, readVerfallsdatum As Date, readAnlageDatum As Date
        Dim fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg = Nothing
        Dim faEinlastung As Boolean = False, faCharge As String = String.Empty, foundCharge As Boolean = False
        Dim mdeChargenNummer As String = String.Empty

        Dim chargen As ChargenEintragCollection


        ' These checks run before the Try, so a missing position or an invalid date reaches the
        ' caller as an exception rather than being logged and turned into an empty result.
        If mdePos Is Nothing Then Throw New ArgumentNullException("mdePos")
        If Not IsValidDate(mdeAnlageDatum) Then Throw New ArgumentNullException("mdeAnlageDatum")
        If Not IsValidDate(mdeAnlageVerfallsdatum) Then Throw New ArgumentNullException("mdeAnlageVerfallsdatum")

        Try
            mdeChargenNummer = mdePos.Artikelnummer

            ' Times are cut off here so that the SQL filter and the later in-loop comparisons
            ' compare whole days only.
            mdeAnlageDatum = mdeAnlageDatum.Date
            mdeAnlageVerfallsdatum = mdeAnlageVerfallsdatum.Date

            ' Articles set up to use material charges try the BOM path first; if that yields no
            ' charge text, control falls through to the daily-order lookup below.
            If MdeChargenFunctions.FertigungsArtikelMitMaterialChargeVerwenden(_man, mdePos.Artikelnummer) Then
                '-- Die Materialchargen der Ausgangsmaterialien aus der Ressourcenliste verwenden
                chargen = Me.LookupMaterialchargenFromStueckliste(mdePos)


                ' Collects all material charges into one comma-separated text; Menge is summed as
                ' well, but only the charge text is returned.
                Dim fertigungsChargen As Charge = New Charge

                ' An empty collection, including one from a position that is not a PPS resource
                ' list or production BOM, leaves the charge text empty.
                If chargen.Count > 0 Then

                    For Each sChg As ChargenEintrag In chargen
                        If fertigungsChargen.Charge.Length > 0 Then
                            fertigungsChargen.Charge += ","
                        End If

                        fertigungsChargen.Charge += sChg.Charge
                        fertigungsChargen.Menge = fertigungsChargen.Menge + sChg.Menge

                    Next

                    ' The joined text is capped at 50 characters, so a long list is cut in the
                    ' middle of an entry, e.g. twelve five-character charges joined by commas give
                    ' 71 characters, of which the first 50 are kept.
                    If fertigungsChargen.Charge.Length > 50 Then
                        fertigungsChargen.Charge = Left(fertigungsChargen.Charge, 50)
                    End If
                End If

                If fertigungsChargen.Charge.Length > 0 Then
                    Return fertigungsChargen.Charge
                End If
            End If

            '-- Den eigenen Autocharge über Anlage-Datum, Verfallsdatum, Charge ermitteln
            sqlF = New StringBuilder()
            ' The article number (held in mdeChargenNummer) and both day values narrow the search
            ' to open orders of this Mandant with the same creation and expiry day.
            sqlF.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", _man.Id,
                              Renlarex.Core.Tools.SqlStrings.ToSqlString(mdeChargenNummer))
            sqlF.AppendFormat(" AND ({0} = {1})", "USER_MDEAutoAnalgeDatum", DateToAdo(mdeAnlageDatum))
            sqlF.AppendFormat(" AND ({0} = {1})", "USER_MDEAutoAnlageVerfallsdatum", DateToAdo(mdeAnlageVerfallsdatum))
            sqlF.Append(" AND IstBeendet = 0")

            sql = New StringBuilder()
            ' Only the three MDE user fields plus BelID and IstEingelastet are read;
            ' IstEingelastet is read into faEinlastung but does not change which row is chosen.
            sql.AppendFormat("SELECT BelID, IstEingelastet, {0}, {1}, {2}", "USER_MDEAutoAnalgeDatum", "USER_MDEAutoAnlageCharge", "USER_MDEAutoAnlageVerfallsdatum")
            sql.AppendFormat(" FROM {0} WITH (ReadUncommitted) WHERE {1}", "ELBELORPpsFaBelege", sqlF.ToString())
            ' Rows arrive with the highest BelID first, so among several matching orders the one
            ' with the highest BelID wins.
            sql.Append(" ORDER BY BelID DESC")

            ' The ReadUncommitted table hint lets the query see rows from transactions that are
            ' still open.
            reader = _man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

            Do While reader.Read
                faEinlastung = reader.GetDBBoolean("IstEingelastet")
                readAnlageDatum = ConversionHelper.ToDateTime(reader.GetDateTime("USER_MDEAutoAnalgeDatum"))
                readCharge = ConversionHelper.ToString(reader.GetString("USER_MDEAutoAnlageCharge"))
                readVerfallsdatum = ConversionHelper.ToDateTime(reader.GetDateTime("USER_MDEAutoAnlageVerfallsdatum"))

                ' A row is accepted only if it passes every check below: a non-empty charge, the
                ' same creation day, and, when the expiry date is valid, the same expiry day.
                foundCharge = True

                If foundCharge And String.IsNullOrEmpty(readCharge) Then
                    foundCharge = False
                End If

                If foundCharge And Not Date.Equals(readAnlageDatum.Date, mdeAnlageDatum.Date) Then
                    foundCharge = False
                End If

                ' The dates are checked again on the values read back, so a row that the SQL
                ' equality let through still has to match by day here.
                If foundCharge And IsValidDate(mdeAnlageVerfallsdatum) Then
                    If Not Date.Equals(readVerfallsdatum.Date, mdeAnlageVerfallsdatum.Date) Then
                        foundCharge = False
                    End If
                End If

                If foundCharge And Not (faEinlastung) Then
                End If

                ' The first row that passes ends the loop; if none passes, faCharge keeps its
                ' initial String.Empty.
                If foundCharge Then
                    faCharge = readCharge
                    Exit Do
                End If

            Loop

            ' The reader is released on the normal path here and in the Catch block on the error
            ' path.
            ToolsErrors.DisposeReader(reader)
            Return faCharge


        Catch ex As Exception
            ' Any failure, including one thrown from LookupMaterialchargenFromStueckliste, is
            ' logged into Errors and reported as no charge.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            If reader IsNot Nothing Then ToolsErrors.DisposeReader(reader)
            Return String.Empty

        End Try

    End Function


    ''' <summary>
    ''' Erstellt für den Artikel der Position einen PPS-Tagesauftrag mit den Anlagedaten, speichert ihn und lastet ihn ein.
    ''' </summary>
    ''' <returns>Das Beleg-Handle des Tagesauftrags, bei Fehlern 0.</returns>
    Private Function createTagesauftrag(ByVal mdePos As MdeBelegPosition, ByVal mdeAnlageDatum As Date,
                                        ByVal mdeAnlageCharge As String, ByVal mdeAnlageVerfallsdatum As Date) As Int32

        Dim fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg = Nothing
        Dim faHandle As Int32 = 0

        ' Unlike GetTagesauftragCharge, only the creation date is required; an invalid expiry date
        ' just leaves that user field unset.
        If mdePos Is Nothing Then Throw New ArgumentNullException("mdePos")
        If Not IsValidDate(mdeAnlageDatum) Then Throw New ArgumentNullException("mdeAnlageDatum")

        Try
            ' Only the day is stored in USER_MDEAutoAnalgeDatum, which matches the day-only
            ' comparison in GetTagesauftragCharge.
            mdeAnlageDatum = mdeAnlageDatum.Date

            ' A Nothing result is turned into an OfficeLineException with code 25020; all failures
            ' below use the same code and end in the Catch.
            fa = PPSIntegration.CreateFertigungsauftrag(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, "",
                                                        False, Errors)

            If fa Is Nothing Then Throw New OfficeLineException(25020,
                                                                String.Format(
                                                                    "PPS-Tagesauftrag für Artikel '{0}' anlegen fehlgeschlagen.",
                                                                    mdePos.Artikelnummer))

            '-- USER_MDEAutoAnalgeDatum
            fa.UserDefinedFields.Item("USER_MDEAutoAnalgeDatum").Value = mdeAnlageDatum

            '-- USER_MDEAutoAnlageCharge
            fa.UserDefinedFields.Item("USER_MDEAutoAnlageCharge").Value = mdeAnlageCharge

            '-- USER_MDEAutoAnlageVerfallsdatum
            If IsValidDate(mdeAnlageVerfallsdatum) Then

                ' The expiry date is written unchanged, including any time part.
                fa.UserDefinedFields.Item("USER_MDEAutoAnlageVerfallsdatum").Value = mdeAnlageVerfallsdatum
            End If

            ' The order is always created for a target quantity of 1, and the production quantity
            ' is set to the same value.
            fa.Sollmenge = 1
            fa.Fertigungsmenge = fa.Sollmenge

            fa.Recalc(False)
            fa.Terminieren()

            ' The order must be saved before it can be loaded in (eingelastet); after loading in,
            ' it is saved a second time.
            If (fa.Save()) Then
                '-- Autocharge einlasten
                If Not fa.Einlasten(False) Then
                    Throw New OfficeLineException(25020, String.Format(My.Resources.ErrTagesauftragEinlasten, mdePos.Artikelnummer, fa.Errors.GetDescriptionSummary))
                End If

                ' A failed second save without any entries in fa.Errors is not treated as an
                ' error, and the handle is still returned.
                If Not fa.Save(False) Then
                    '-- Normalerweise sollte kein Fehler da sein
                    If fa.Errors.Count > 0 Then
                        Throw New OfficeLineException(25020, fa.Errors.GetDescriptionSummary)
                    End If
                End If

            Else
                Throw New OfficeLineException(25020, String.Format(My.Resources.ErrTagesauftragCreate, mdePos.Artikelnummer, fa.Errors.GetDescriptionSummary))
            End If

            ' Only reached after save, loading in and the second save have all gone through; every
            ' failure path returns 0 instead.
            faHandle = fa.BelegHandle

            Return faHandle

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return 0
        Finally
            fa = Nothing
            ' Runs on success and on failure alike; faHandle is 0 when the order was not created.
            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)",
                                       mdePos.Errors.ParentErrorPrefix, TypeName(Me) & "::createTagesauftrag",
                                       faHandle, Errors.NumberOfErrors, Errors.NumberOfWarnings))
        End Try

    End Function

    ''' <summary>
    ''' Sammelt aus den Stücklistenpositionen einer PPS-Ressourcenliste, deren Artikel mit Materialcharge konfiguriert sind,
    ''' die gebuchten Chargen mit positiver Menge.
    ''' </summary>
    Private Function LookupMaterialchargenFromStueckliste(ByVal mdePos As MdeBelegPosition) As ChargenEintragCollection
        Dim posReferenz As MdePositionReferenz

        Dim posReferenzimMde As MdeBelegPosition

        Dim lp As LagerPositionWithArtikel

        If mdePos Is Nothing Then Throw New ArgumentNullException("mdePos")
        Dim chargen As ChargenEintragCollection = New ChargenEintragCollection()

        Try
            '-- Nur für PPS-Ressourcenlisten und Produktionsstücklisten
            If mdePos.StuecklistenTyp <> MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste And mdePos.StuecklistenTyp <> MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion Then
                ' Any other BOM type returns the empty collection, so the caller then falls back
                ' to the daily-order lookup.
                Debug.Print(String.Format("{0} keine PPS-Ressoucenliste (Stuecklistentyp {1})",
                                              mdePos.Errors.ParentErrorPrefix, mdePos.StuecklistenTyp))

                Return chargen
            End If

            ' The BOM is walked from the last entry to the first, which sets the order in which
            ' charges are handed to Merge.
            Dim cnt As Int32 = mdePos.Stueckliste.Count - 1
            For i As Int32 = cnt To 0 Step -1
                posReferenzimMde = mdePos.Stueckliste(i)

                ' Only plain article positions without their own BOM count as material; positions
                ' with nested BOMs are not searched.
                If posReferenzimMde.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel And
                        posReferenzimMde.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then

                    '-- Material-Artikel identifizieren
                    If MdeChargenFunctions.RessourcenPositionMitMaterialCharge(_man,
                                                               posReferenzimMde.Artikelnummer, mdePos.Artikelnummer, String.Empty) Then

                        ' Each reference holds one storage booking of the material, and its
                        ' charges are read from the converted storage position.
                        For Each posReferenz In posReferenzimMde.MdePosReferenzen

                            '-- Referenzen ohne Menge überspringen
                            If Decimal.Compare(posReferenz.MengeBasis, 0D) = 0 Then

                                ' A reference whose base quantity is exactly zero adds no charges.
                                Continue For
                            End If

                            lp = posReferenz.ToLagerPositionWithArtikelnummer()

                            ' A reference with a missing or empty charge collection adds nothing.
                            If lp.ChargenCollection IsNot Nothing AndAlso lp.ChargenCollection.Count > 0 Then
                                '-- Wurden Chargen eingebucht, diese mit positiver Menge übernehmen
                                For Each chgEintrag As ChargenEintrag In lp.ChargenCollection
                                    ' Charges with zero or negative quantity are left out, so only
                                    ' positive bookings reach the result.
                                    If chgEintrag.Menge > 0 Then
                                        belnetor.OfficeLine.Integration.Extensions.ChargenEintragCollection.Merge(chargen, chgEintrag)
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            Next
            ' The result may be empty, which GetTagesauftragCharge treats the same way as having
            ' no material charges.
            Return chargen

        Catch ex As Exception
            ' Errors are not logged here but rethrown, so the caller's handler decides what
            ' happens.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the earliest valid expiry date found below a position, recursing through nested
    ''' BOMs; if none is found, the DateTime.MinValue it starts with is returned.
    ''' </summary>
    Private Function getMinVerfallsdatumFromMdeStueckliste(mdePos As MdeBelegPosition) As Date

        If mdePos Is Nothing Then Throw New ArgumentNullException("mdePos")

        ' chargenVerfallsDatum holds the running minimum; while it is still not a valid date, the
        ' first valid candidate replaces it.
        Dim chargenVerfallsDatum As Date = DateTime.MinValue
        Dim chargenVerfallsDatumBasis As Date = DateTime.MinValue

        Try
            Debug.Print(String.Format("MDE-Pos.{0}: (Stuecklistentyp {1})", mdePos.PosIndex, mdePos.StuecklistenTyp))

            ' PPS resource lists and production BOMs hold no charges themselves, so each BOM entry
            ' is asked recursively and the smallest answer is kept.
            If mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste Or
                 mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypProduktion Then

                For Each ressPosKopf As MdeBelegPosition In mdePos.Stueckliste

                    ' A child that finds nothing returns a value that fails IsValidDate and is
                    ' skipped, so it cannot lower the minimum.
                    chargenVerfallsDatumBasis = getMinVerfallsdatumFromMdeStueckliste(ressPosKopf)

                    ' Example: children returning expiry days 10, none and 3 give 10 after the
                    ' first, leave it after the second, and end with 3.
                    If IsValidDate(chargenVerfallsDatumBasis) Then
                        If IsValidDate(chargenVerfallsDatum) Then
                            If (chargenVerfallsDatumBasis < chargenVerfallsDatum) Then
                                chargenVerfallsDatum = ConversionHelper.ToDateTime(chargenVerfallsDatumBasis)
                            End If
                        Else
                            chargenVerfallsDatum = ConversionHelper.ToDateTime(chargenVerfallsDatumBasis)
                        End If
                    End If
                Next

                Return chargenVerfallsDatum

            ElseIf mdePos.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypKeineStueckliste Then

                ' A plain article position takes candidate dates from the charges booked on each
                ' of its references.
                For Each ressPosRef As MdePositionReferenz In mdePos.MdePosReferenzen

                    For Each ressPosCharge As MdePositionRefCh In ressPosRef.MdePosRefChargen

                        ' The candidate is reset for every charge, so one charge without any date
                        ' cannot reuse the value of the previous charge.
                        chargenVerfallsDatumBasis = DateTime.MinValue

                        If Not String.IsNullOrEmpty(ressPosCharge.Charge) Then
                            ' A named charge is looked up by this position's article and variant,
                            ' and the expiry date recorded on the MDE charge entry is used only
                            ' when no charge name was given.
                            chargenVerfallsDatumBasis = MdeChargenFunctions.ChargeGetVerfallsdatum(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, ressPosCharge.Charge)
                        ElseIf IsValidDate(ressPosCharge.Verfallsdatum) Then
                            chargenVerfallsDatumBasis = ConversionHelper.ToDateTime(ressPosCharge.Verfallsdatum)
                        End If

                        If IsValidDate(chargenVerfallsDatumBasis) Then
                            If IsValidDate(chargenVerfallsDatum) Then
                                If (chargenVerfallsDatumBasis < chargenVerfallsDatum) Then
                                    chargenVerfallsDatum = ConversionHelper.ToDateTime(chargenVerfallsDatumBasis)
                                End If
                            Else
                                chargenVerfallsDatum = ConversionHelper.ToDateTime(chargenVerfallsDatumBasis)
                            End If
                        End If

                    Next
                Next

                Return chargenVerfallsDatum
            Else
                ' Other BOM types, such as trading BOMs, contribute no expiry date.
                Return chargenVerfallsDatum

            End If

        Catch ex As Exception
            ' On error the minimum found so far is returned, so a failure in one branch of the
            ' recursion does not stop the other branches.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return chargenVerfallsDatum

        End Try
    End Function

    Private Function PalettenLagerplatzAktualisieren(ByVal mdeBeleg As MdeBeleg) As Boolean
        Dim sql As StringBuilder
        Dim lagerplatzID As Int32
        Dim prevLagerplatzID As Int32

        Dim errGleicherLagerplatz As String

        Try
            '-- Ohne RVB keine Paletten
            If Not MdeBasicFunctions.HatRVB() Then
                ' Without RVB there are no pallets to check, which counts as success.
                Return True
            End If

            '-- Methode PalettenLagerplatzAktualisieren nur für die dafür eingerichteten Belegarten durchführen
            If Not MdeBelegarten.MdeBelegArt(_man, mdeBeleg.MdeBelegKennzeichen).IstPalettenLagerplatzAktualisieren Then
                ' Document types not set up for this update also count as success, leaving the
                ' positions unchanged.
                Return True
            End If

            ' Set when one position's pallets lie on different storage locations; checked at each
            ' loop level so that all nested loops stop.
            Dim stopperDerFreude As Boolean = False

            For Each posBeleg As MdeBelegPosition In mdeBeleg.MdePositionenAll

                If stopperDerFreude Then Exit For
                ' -1 means that no pallet location has been seen yet for this position; the value
                ' is shared by all references and pallets of the position.
                prevLagerplatzID = -1

                If posBeleg.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then

                    ' Positions with a trading BOM are skipped and keep their storage locations.
                    If posBeleg.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypHandel Then

                        Continue For    '-- Handelsstücklisten überspringen
                    End If

                    For Each posRef As MdePositionReferenz In posBeleg.MdePosReferenzen

                        If stopperDerFreude Then Exit For
                        For Each palRef As MdePositionRefPal In posRef.MdePosRefPaletten

                            If stopperDerFreude Then Exit For
                            ' Reset for each pallet, so a pallet without a shipping unit stays at
                            ' 0 and changes nothing.
                            lagerplatzID = 0

                            '-------------------------------------------------------------------------
                            '-- Nur prüfen, wenn die Versandeinheit eingebucht wurde
                            '-------------------------------------------------------------------------

                            If Not String.IsNullOrEmpty(palRef.Versandeinheit) Then
                                ' The pallet's location is looked up by Mandant, shipping unit and
                                ' document year; 0 is the default when no row matches.
                                sql = New StringBuilder()
                                sql.AppendFormat("(Mandant = {0})", _man.Id)
                                sql.AppendFormat(" AND (Versandeinheit = {0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(palRef.Versandeinheit))
                                sql.AppendFormat(" AND (BelegJahr = {0})", palRef.Belegjahr)

                                lagerplatzID = _man.MainDevice.GenericConnection.Lookup.GetInt32("LagerplatzID", "abaPaletten", sql.ToString(), 0)

                                If lagerplatzID > 0 Then
                                    ' Example: pallets of one position on locations 7, 7 and 9 set
                                    ' the reference to 7, pass the second pallet, and stop at the
                                    ' third with error 5616.
                                    If prevLagerplatzID = -1 Then
                                        prevLagerplatzID = lagerplatzID

                                    ElseIf lagerplatzID <> prevLagerplatzID Then
                                        '-- Errors-Collection zurück geben
                                        errGleicherLagerplatz = MdeConst.LoadResString(616)

                                        ' Exit For leaves only the pallet loop; the flag then
                                        ' stops the reference and position loops, and the
                                        ' mismatching pallet updates nothing.
                                        Errors.AppendError(5616, errGleicherLagerplatz)
                                        stopperDerFreude = True
                                        Exit For
                                    End If
                                End If
                            End If

                            If lagerplatzID > 0 Then

                                ' The position's LagerplatzID is overwritten only for storage
                                ' effects other than LpNo and LpYes, and only when it was already
                                ' set to a different location.
                                If PalettenManager.BehaviorConfig.LagerWirkung <> PalettenEnum.PalLagerWirkung.PalLagerWirkungLpNo And
                                    PalettenManager.BehaviorConfig.LagerWirkung <> PalettenEnum.PalLagerWirkung.PalLagerWirkungLpYes Then

                                    If posBeleg.LagerplatzID > 0 And posBeleg.LagerplatzID <> lagerplatzID Then
                                        posBeleg.LagerplatzID = lagerplatzID
                                    End If
                                End If

                                '-- LagerplatzID und HerkunftsLPKennung werden für alle Artikel als gleich vorausgesetzt
                                If posBeleg.HerkunftsLPKennung > 0 And posBeleg.HerkunftsLPKennung <> lagerplatzID Then
                                    ' An origin location that is already set is moved to the
                                    ' pallet's location whatever the storage-effect setting.
                                    posBeleg.HerkunftsLPKennung = lagerplatzID
                                End If

                                ' A position with neither value set gets the pallet's location for
                                ' both.
                                If posBeleg.LagerplatzID = 0 And posBeleg.HerkunftsLPKennung = 0 Then

                                    posBeleg.LagerplatzID = lagerplatzID
                                    posBeleg.HerkunftsLPKennung = lagerplatzID

                                End If
                            End If
                        Next

                    Next
                End If
            Next

            ' False only when a location mismatch was found; the error text is then in Errors.
            Return Not stopperDerFreude

        Catch ex As Exception
            ' After logging, the function ends without a Return and so returns False, the Boolean
            ' default.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)

        End Try

    End Function

#End Region

End Class
