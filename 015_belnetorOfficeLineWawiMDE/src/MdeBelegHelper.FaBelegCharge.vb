' Turns scanned pallets into MDE positions, copies the positions of an MDE document that carry a
' given reference, and finds or creates the daily production order (FA document) and charge used
' by online production. InitTagesauftragChargeVerfallsdatum first settles a charge and expiry date
' through getTagesauftragChargeVerfallsdatum. It then asks getFaBelegForOnlineProduktion for the
' order, which falls back to InitFaBelegForOnlineProduktion to query ELBELORPpsFaBelege, end stale
' open orders, and reuse or create one for the day. CreateChargennummerMitZaehler derives a
' suffixed charge number when an existing charge has a different expiry date. Most instance
' methods log failures to Errors and return 0 or Nothing instead of throwing.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Chargen.ChargenVerwaltung
Imports Renlarex.OfficeLine.Wawi.BelegBasic

Partial Public Class MdeBelegHelper

    ''' <summary>
    ''' Recurses depth-first over the pallet tree. A top-level call passes Nothing, and the pallet
    ''' itself is then passed down as the scanned pallet. For A containing B containing C, the calls
    ''' are (A, Nothing), (B, A) and (C, A): every descendant records A, and A's own positions
    ''' record no scanned-with values.
    ''' </summary>
    Private Sub addPalette2MdeBeleg(pal As IPalette, gescanntePalette As IPalette)
        Dim childPalette As IPalette
        Dim palPos As IPalettePosition
        Dim chargenEintrag As belnetor.OfficeLine.Integration.Charge
        Dim snEintrag As SeriennummernEintrag
        Dim mdePos As MdeBelegPosition
        Dim posRef As MdePositionReferenz
        Dim posRefCh As MdePositionRefCh
        Dim posRefPal As MdePositionRefPal

        ' Children are handled before the pallet's own positions, so nested positions are appended
        ' to VorbereiteterMdeBeleg first.
        For Each childPalette In pal.ChildPaletten
            If gescanntePalette Is Nothing Then
                addPalette2MdeBeleg(childPalette, pal)
            Else
                addPalette2MdeBeleg(childPalette, gescanntePalette)
            End If
        Next

        For Each palPos In pal.Positionen
            ' Each pallet position becomes a separate new MDE position. Nothing is merged with
            ' positions already in the prepared document.
            mdePos = VorbereiteterMdeBeleg.addPosition()
            ' The quantity type is copied from the pallet position onto the new MDE position, not
            ' the other way.
            mdePos.InitArtikel(palPos.Artikelnummer, palPos.AuspraegungID, True)
            mdePos.MengeArt = palPos.Mengeart
            mdePos.MengeBasis = palPos.MengeBasis
            mdePos.Menge = palPos.Menge
            ' One reference per position carries the same quantities as the position; charges,
            ' serial numbers and the pallet link hang off this reference.
            posRef = mdePos.addMdePositionReferenz()
            posRef.MengeBasis = palPos.MengeBasis
            posRef.Menge = palPos.Menge
            ' Charge entries are copied with their quantity, serial numbers only by number.
            For Each chargenEintrag In palPos.Chargen
                posRefCh = posRef.AddMdePositionCharge(chargenEintrag.Charge)
                posRefCh.Menge = chargenEintrag.Menge
            Next
            For Each snEintrag In palPos.Seriennummern
                posRef.AddMdePositionSeriennummer(snEintrag.Seriennummer)
            Next
            ' The pallet link is keyed by shipping unit and document year of the position's own
            ' pallet; the scanned pallet is stored separately below.
            posRefPal = posRef.AddMdePositionPalette(palPos.Versandeinheit, palPos.Belegjahr)
            posRefPal.StID = palPos.StID
            If gescanntePalette IsNot Nothing Then
                posRefPal.GescanntMitVersandeinheit = gescanntePalette.Versandeinheit
                posRefPal.GescanntMitBelegJahr = gescanntePalette.Belegjahr
            End If
            ' Writes back to the pallet position, not to the MDE position.
            palPos.CollectionKey = palPos.ToString()
        Next
    End Sub

    ''' <summary>
    ''' Returns detached copies of the positions in mdeBeleg that reference
    ''' referenzTyp/referenzBelId, with quantities reset and matching references merged. Returns an
    ''' empty collection when device validation fails, and Nothing when an exception occurs, so
    ''' callers must handle both.
    ''' </summary>
    Public Function GetMdePositionenByReferenz(mdeBeleg As MdeBeleg, referenzTyp As String, referenzBelId As Integer) As MdePositionen
        Dim positionen As New MdePositionen()
        Dim neuePos As MdeBelegPosition
        Dim i As Integer
        Dim uebernehmen As Boolean
        Dim securityApp As MdeEnum.SECURITY_APPS
        Dim securityAppName As String
        Dim vorgaengerGefunden As Boolean
        Dim belegKopie As MdeBeleg
        Dim quellPositionen As MdePositionen
        Dim quellPos As MdeBelegPosition
        Dim posRef As MdePositionReferenz
        Dim zusammengefasst As Boolean

        Try
            ' The first matching document-type check decides the security app; an unmatched type
            ' falls through to the unknown app before validation.
            If MdeBelegarten.MdeBelegartIstEK(_man, mdeBeleg.MdeBelegKennzeichen) Then
                securityApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_EK
            ElseIf MdeBelegarten.MdeBelegartIstVK(_man, mdeBeleg.MdeBelegKennzeichen) Then
                securityApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_VK
            ElseIf MdeBelegarten.MdeBelegartIstInventur(_man, mdeBeleg.MdeBelegKennzeichen) Then
                securityApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_INV
            ElseIf MdeBelegarten.MdeBelegartIstKommissionierung(_man, mdeBeleg.MdeBelegKennzeichen) Then
                securityApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_KOMMISSIONIERUNG
            ElseIf MdeBelegarten.MdeBelegartIstLagerbewegung(_man, mdeBeleg.MdeBelegKennzeichen) Then
                securityApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_LAGER
            ElseIf MdeBelegarten.MdeBelegartIstPPS(_man, mdeBeleg.MdeBelegKennzeichen) Then
                securityApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_PPS
            ElseIf MdeBelegarten.MdeBelegartIstPpsZeiterfassung(_man, mdeBeleg.MdeBelegKennzeichen) Then
                securityApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_PPS_ZEITERFASSUNG
            Else
                securityApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_UNKNOWN
            End If
            securityAppName = Security.GetSecurityAppName(securityApp)
            ' On a rejected device the still-empty collection is returned; the reason is left in
            ' Errors.
            If Not Security.ValidateMdeDevice(_man, securityApp, mdeBeleg.MachineID, True, Errors) Then
                Return positionen
            End If

            vorgaengerGefunden = False
            ' The copies get this separate document copy as Parent rather than mdeBeleg itself.
            belegKopie = New MdeBeleg()
            belegKopie.Initialize(_man, mdeBeleg.Belegjahr, mdeBeleg.MdeBelegKennzeichen)
            belegKopie.CopyValues(mdeBeleg, False, True)
            quellPositionen = mdeBeleg.MdePositionen
            For posIndex As Integer = 0 To quellPositionen.Count - 1
                quellPos = quellPositionen(posIndex)
                ' Pallet positions are taken only if a matching non-pallet position appeared since
                ' the previous pallet position. Non-matching positions do not clear the flag. For
                ' [X matches, Y does not, P1, Z does not, P2], X and P1 are taken, while Y, Z and
                ' P2 are not.
                If quellPos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette Then
                    uebernehmen = vorgaengerGefunden
                    vorgaengerGefunden = False
                Else
                    uebernehmen = False
                    For Each referenz As MdePositionReferenz In quellPos.MdePosReferenzen
                        If referenz.ReferenzTyp = referenzTyp AndAlso referenz.ReferenzBelId = referenzBelId Then
                            uebernehmen = True
                            vorgaengerGefunden = True
                            Exit For
                        End If
                    Next
                End If

                If uebernehmen Then
                    neuePos = New MdeBelegPosition()
                    neuePos.Initialize(_man)
                    neuePos.Parent = belegKopie
                    neuePos.CopyValues(quellPos, False, False)
                    positionen.AddItem(neuePos)
                    ' Quantities are zeroed after CopyValues, so the copy does not carry the
                    ' source position's totals.
                    neuePos.Menge = 0D
                    neuePos.MengeBasis = 0D
                    neuePos.MengeVerarbeitet = 0D
                    ' For pallet positions every reference is copied; for other positions only
                    ' references with the requested type and document id.
                    For i = 0 To quellPos.MdePosReferenzen.Count - 1
                        posRef = quellPos.MdePosReferenzen(i)
                        If Not (quellPos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette) Then
                            If posRef.ReferenzTyp <> referenzTyp OrElse Not (posRef.ReferenzBelId = referenzBelId) Then
                                Continue For
                            End If
                        End If

                        zusammengefasst = False
                        ' Searches the copy's references from the end and merges into the first
                        ' one that compares equal under both flags.
                        For k As Integer = neuePos.MdePosReferenzen.Count - 1 To 0 Step -1
                            Dim zielRef As MdePositionReferenz = neuePos.MdePosReferenzen(k)
                            If MdePosRefEquals(zielRef, posRef, True, True) Then
                                MergeMdePosRef(zielRef, posRef, True)
                                zusammengefasst = True
                                Exit For
                            End If
                            ' The looser comparison only produces a debug message; it never
                            ' merges.
                            If MdePosRefEquals(zielRef, posRef, False, True) Then
                                Debug.Print(String.Format("MDE-PosRef '{0}' mengenmaessig bedingt zusammenfassbar", posRef.ToString()))
                            End If
                        Next
                        ' A reference that matched nothing already on the copy is appended as its
                        ' own entry.
                        If Not zusammengefasst Then AddMdePosRef(neuePos, posRef, True)
                        posRef = Nothing
                    Next
                End If
                quellPos = Nothing
            Next
            Return positionen
        Catch ex As Exception
            ' Any exception is logged to Errors, and Nothing is returned instead of a partial
            ' collection.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the FA document id in this order: the first reference if it is of type "FA" with a
    ''' positive id, then the parent document's FaBelID, then a lookup or creation. Only reference
    ''' index 0 is examined. Failure yields 0 with the error logged, never an exception to the
    ''' caller.
    ''' </summary>
    Private Function getFaBelegForOnlineProduktion(mdePos As MdeBelegPosition, mdeAnlageDatum As DateTime, mdeAnlageCharge As String, mdeAnlageVerfallsdatum As DateTime) As Integer
        Try
            Dim faBelId As Integer = 0
            If mdePos.MdePosReferenzen.Count > 0 Then
                If mdePos.MdePosReferenzen(0).ReferenzTyp = "FA" AndAlso mdePos.MdePosReferenzen(0).ReferenzBelId > 0 Then
                    faBelId = mdePos.MdePosReferenzen(0).ReferenzBelId
                End If
            End If
            If faBelId = 0 AndAlso mdePos.Parent.FaBelID > 0 Then faBelId = mdePos.Parent.FaBelID
            If faBelId = 0 Then faBelId = InitFaBelegForOnlineProduktion(mdePos, mdeAnlageDatum, mdeAnlageCharge, mdeAnlageVerfallsdatum)
            If Not (faBelId > 0) Then
                ' Caught by this method's own Catch, so the message ends up in Errors and 0 is
                ' returned.
                Throw New OfficeLineException(25020, String.Format(My.Resources.ErrTagesauftragNoFound, mdePos.PosIndex))
            End If
            Return faBelId
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Finds or creates the order for the article/variant and day. A missing position or invalid
    ''' date throws before the Try, so those reach the caller. Every other failure is logged and
    ''' returns 0.
    ''' </summary>
    Private Function InitFaBelegForOnlineProduktion(mdePos As MdeBelegPosition, mdeAnlageDatum As DateTime, mdeAnlageCharge As String, mdeAnlageVerfallsdatum As DateTime) As Integer
        Dim sql As StringBuilder
        Dim faBelId As Integer = 0
        Dim gefundeneBelId As Integer = 0
        Dim anlageDatum As DateTime
        Dim anlageCharge As String
        Dim anlageVerfallsdatum As DateTime
        Dim passend As Boolean = False

        If mdePos Is Nothing Then Throw New ArgumentNullException("mdePos")
        If Not DateTimeHelper.IsValidDate(mdeAnlageDatum) Then Throw New ArgumentNullException("mdeAnlageDatum")

        Try
            ' Day granularity: 10th 14:30 becomes 10th 00:00 for both queries and all comparisons
            ' below.
            mdeAnlageDatum = mdeAnlageDatum.Date

            sql = New StringBuilder()
            ' First pass: open orders of this client and article/variant created strictly before
            ' the day. With a day of the 10th, an order stamped 9th 23:00 is ended, while one
            ' stamped 10th 08:00 is not selected.
            sql.AppendFormat("SELECT BelID, {0}", "USER_MDEAutoAnalgeDatum")
            sql.AppendFormat(" FROM {0} WITH (ReadUncommitted)", "ELBELORPpsFaBelege")
            sql.AppendFormat(" Where Mandant = {0}", _man.Id)
            sql.AppendFormat(" AND Artikelnummer = {0} AND AuspraegungID = {1}", SqlStrings.ToSqlString(mdePos.Artikelnummer), mdePos.AuspraegungID)
            sql.AppendFormat(" AND ({0} < {1})", "USER_MDEAutoAnalgeDatum", DateTimeHelper.DateToAdo(mdeAnlageDatum))
            sql.Append(" AND IstBeendet = 0")
            sql.AppendFormat(" ORDER BY {0}, {1}", "USER_MDEAutoAnalgeDatum", "BelID")
            Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sql.ToString())
                While reader.Read()
                    faBelId = reader.GetInt32("BelID")
                    anlageDatum = ConversionHelper.ToDateTime(reader.GetDateTime("USER_MDEAutoAnalgeDatum"))
                    ' Compares date parts again, so only orders from an earlier calendar day are
                    ' ended.
                    If DateTime.Compare(anlageDatum.Date, mdeAnlageDatum.Date) < 0 Then
                        FertigungsauftragBeenden(_man, faBelId, Errors)
                    End If
                End While
            End Using

            ' Second pass: orders stamped with exactly the day's midnight, in any state including
            ' ended. Ordered by BelID, so the lowest matching id wins.
            sql = New StringBuilder()
            sql.AppendFormat("SELECT BelID, IstEingelastet, IstBeendet, {0}, {1}, {2}", "USER_MDEAutoAnalgeDatum", "USER_MDEAutoAnlageCharge", "USER_MDEAutoAnlageVerfallsdatum")
            sql.AppendFormat(" FROM {0} WITH (ReadUncommitted)", "ELBELORPpsFaBelege")
            sql.AppendFormat(" where Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2}", _man.Id, SqlStrings.ToSqlString(mdePos.Artikelnummer), mdePos.AuspraegungID)
            sql.AppendFormat(" AND ({0} = {1})", "USER_MDEAutoAnalgeDatum", DateTimeHelper.DateToAdo(mdeAnlageDatum))
            sql.Append(" ORDER BY BelID")
            Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sql.ToString())
                While reader.Read()
                    faBelId = reader.GetInt32("BelID")
                    anlageDatum = ConversionHelper.ToDateTime(reader.GetDateTime("USER_MDEAutoAnalgeDatum"))
                    anlageCharge = ConversionHelper.ToString(reader.GetString("USER_MDEAutoAnlageCharge"))
                    anlageVerfallsdatum = ConversionHelper.ToDateTime(reader.GetDateTime("USER_MDEAutoAnlageVerfallsdatum"))

                    ' Date must match. The charge is compared only if one was passed, and the
                    ' expiry only if it is a valid date. With no charge and an invalid expiry, the
                    ' first order of the day is taken.
                    passend = True
                    If passend And Not DateTime.Equals(anlageDatum.Date, mdeAnlageDatum.Date) Then passend = False
                    If passend And Not String.IsNullOrEmpty(mdeAnlageCharge) Then
                        If Not String.Equals(anlageCharge, mdeAnlageCharge) Then passend = False
                    End If
                    If passend And DateTimeHelper.IsValidDate(mdeAnlageVerfallsdatum) Then
                        If Not DateTime.Equals(anlageVerfallsdatum.Date, mdeAnlageVerfallsdatum.Date) Then passend = False
                    End If

                    If passend Then
                        Dim faBeleg As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(_man)
                        faBeleg.Initialize()
                        ' An order that cannot be loaded is skipped, and the next row is tried.
                        If Not faBeleg.Load(faBelId, False) Then
                            passend = False
                        Else
                            ' A not-yet-released order is released and saved. A failed release
                            ' throws; a failed save throws only when the order reports errors.
                            If Not reader.GetDBBoolean("IstEingelastet") Then
                                If Not faBeleg.Einlasten(False) Then
                                    passend = False
                                    Throw New OfficeLineException(25020, String.Format(My.Resources.ErrTagesauftragEinlasten, mdePos.Artikelnummer, faBeleg.Errors.GetDescriptionSummary()))
                                End If
                                If Not faBeleg.Save(False) Then
                                    If faBeleg.Errors.Count > 0 Then
                                        Throw New OfficeLineException(25020, faBeleg.Errors.GetDescriptionSummary())
                                    End If
                                End If
                            End If
                            ' An ended order is reactivated so it can be used again on the same
                            ' day.
                            If reader.GetDBBoolean("IstBeendet") Then faBeleg.Reaktivieren(False, False, False)
                            faBeleg = Nothing
                            Return faBelId
                        End If
                    End If
                End While
            End Using

            If gefundeneBelId > 0 Then
                Return gefundeneBelId
            End If

            ' No existing order of the day matched, so a new one is created with the same date,
            ' charge and expiry.
            faBelId = createTagesauftrag(mdePos, mdeAnlageDatum, mdeAnlageCharge, mdeAnlageVerfallsdatum)
            Return faBelId
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Fills charge and verfallsdatum for a reference that requires charges, then resolves the FA
    ''' id into faBelId. For positions without charge requirement, the passed charge and date go
    ''' unchanged into the order lookup. Whenever it returns, it returns True: a missing order
    ''' throws.
    ''' </summary>
    Private Function InitTagesauftragChargeVerfallsdatum(mdePosRef As MdePositionReferenz, ByRef charge As String, ByRef verfallsdatum As DateTime, ByRef faBelId As Integer) As Boolean
        Dim fehler As Boolean = False
        If mdePosRef Is Nothing Then Throw New ArgumentNullException("mdePosRef")

        Dim stkCharge As String
        Dim stkVerfallsdatum As DateTime
        Dim keineEindeutigeCharge As Boolean

        ' A charge already on the reference wins: the first one is used, completed, and written
        ' back if the completion replaced it.
        If mdePosRef.Parent.Chargenpflicht > 0 And mdePosRef.MdePosRefChargen.Count > 0 Then
            charge = mdePosRef.MdePosRefChargen(0).Charge
            verfallsdatum = mdePosRef.MdePosRefChargen(0).Verfallsdatum
            getTagesauftragChargeVerfallsdatum(mdePosRef.Parent, charge, verfallsdatum)
            If Not String.IsNullOrEmpty(charge) Then
                If Not String.Equals(charge, mdePosRef.MdePosRefChargen(0).Charge) Then
                    mdePosRef.MdePosRefChargen(0).Charge = charge
                End If
            End If
        ElseIf mdePosRef.Parent.Chargenpflicht > 0 And mdePosRef.MdePosRefChargen.Count = 0 Then
            stkCharge = String.Empty
            keineEindeutigeCharge = False
            ' Without a charge on the reference, only a PPS resource list can supply one, and only
            ' if all its charges agree.
            If mdePosRef.Parent.StuecklistenTyp = MdeEnum.MdeStuecklistenTypen.MdeStuecklistenTypPpsRessourcenliste Then
                For Each stkPos As MdeBelegPosition In mdePosRef.Parent.Stueckliste
                    For Each stkRef As MdePositionReferenz In stkPos.MdePosReferenzen
                        For Each stkRefCh As MdePositionRefCh In stkRef.MdePosRefChargen
                            ' The first charge seen sets the candidate; any different one clears
                            ' it and stops all three loops. [A, A] yields A, [A, A, B] yields
                            ' none.
                            If String.IsNullOrEmpty(stkCharge) Then
                                stkCharge = stkRefCh.Charge
                                ' The expiry comes from the component's own article and variant,
                                ' not from the produced article.
                                stkVerfallsdatum = MdeChargenFunctions.ChargeGetVerfallsdatum(_man, stkRef.Parent.Artikelnummer, stkRef.Parent.AuspraegungID, stkRefCh.Charge)
                            ElseIf stkCharge <> stkRefCh.Charge Then
                                stkCharge = String.Empty
                                keineEindeutigeCharge = True
                                Exit For
                            End If
                        Next
                        If keineEindeutigeCharge Then
                            Exit For
                        End If
                    Next
                    If keineEindeutigeCharge Then
                        Exit For
                    End If
                Next
            End If
            If Not String.IsNullOrEmpty(stkCharge) Then
                getTagesauftragChargeVerfallsdatum(mdePosRef.Parent, stkCharge, stkVerfallsdatum)
                charge = stkCharge
                verfallsdatum = stkVerfallsdatum
                ' The adopted charge is attached to the reference with the reference's full base
                ' quantity.
                mdePosRef.AddMdePositionCharge(charge)
                mdePosRef.MdePosRefChargen(0).Menge = mdePosRef.MengeBasis
            End If
        End If

        ' The order is looked up by the MDE document's date, not by the current date.
        faBelId = getFaBelegForOnlineProduktion(mdePosRef.Parent, mdePosRef.Parent.Parent.Belegdatum.Date, charge, verfallsdatum)
        If Not (faBelId > 0) Then
            fehler = True
            Throw New OfficeLineException(25020, String.Format(My.Resources.ErrTagesauftragNoFound, mdePosRef.Parent.PosIndex))
        End If
        Return Not fehler
    End Function

    ''' <summary>
    ''' Completes the charge/expiry pair for mdePos: a charge without a date gets the stored date,
    ''' and a date without a charge gets a daily charge. With neither, the earliest expiry in the
    ''' position's bill of materials is used first. It then makes sure the resulting charge exists
    ''' in the charge master.
    ''' </summary>
    Private Sub getTagesauftragChargeVerfallsdatum(mdePos As MdeBelegPosition, ByRef chargennummer As String, ByRef verfallsdatum As DateTime)
        If Not String.IsNullOrEmpty(chargennummer) And Not DateTimeHelper.IsValidDate(verfallsdatum) Then
            verfallsdatum = MdeChargenFunctions.ChargeGetVerfallsdatum(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, chargennummer)
        ElseIf String.IsNullOrEmpty(chargennummer) And DateTimeHelper.IsValidDate(verfallsdatum) Then
            chargennummer = GetTagesauftragCharge(mdePos, mdePos.Parent.Belegdatum.Date, verfallsdatum)
        ElseIf String.IsNullOrEmpty(chargennummer) And Not DateTimeHelper.IsValidDate(verfallsdatum) Then
            verfallsdatum = getMinVerfallsdatumFromMdeStueckliste(mdePos)
            chargennummer = GetTagesauftragCharge(mdePos, mdePos.Parent.Belegdatum.Date, verfallsdatum)
        Else
            Debug.Print("Should not happen :-o")
        End If

        ' An existing charge with a different expiry cannot be reused. For "C1" stored with the
        ' 31st but requested with the 30th, a suffixed number such as "C1.1" is derived instead.
        If Not String.IsNullOrEmpty(chargennummer) And DateTimeHelper.IsValidDate(verfallsdatum) And MdeChargenFunctions.ChargeExists(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, chargennummer) Then
            If DateTime.Compare(verfallsdatum, MdeChargenFunctions.ChargeGetVerfallsdatum(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, chargennummer)) <> 0 Then
                chargennummer = CreateChargennummerMitZaehler(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, chargennummer, verfallsdatum, Errors)
            End If
        End If

        ' The creation call differs with the charge-per-variant setting, and only the variant path
        ' inserts the charge explicitly.
        If String.IsNullOrEmpty(chargennummer) Then
            If MdeChargenFunctions.ChargeMitArtikelVarianten(_man) Then
                chargennummer = MdeChargenFunctions.CreateCharge(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, verfallsdatum, 0, Errors)
                Dim eingefuegt As Boolean = MdeChargenFunctions.InsertCharge(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, chargennummer, verfallsdatum, 0, Errors)
            Else
                chargennummer = MdeChargenFunctions.CreateCharge(_man, mdePos.Artikelnummer, chargennummer, verfallsdatum, "", "", 0, 0, DateTime.MinValue, False, Nothing, Errors, True)
            End If
        End If

        ' Whatever number was settled on is inserted if the charge master does not know it yet.
        If Not String.IsNullOrEmpty(chargennummer) Then
            If Not MdeChargenFunctions.ChargeExists(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, chargennummer) Then
                If MdeChargenFunctions.ChargeMitArtikelVarianten(_man) Then
                    If Not MdeChargenFunctions.InsertCharge(_man, mdePos.Artikelnummer, mdePos.AuspraegungID, chargennummer, verfallsdatum, 0, Errors) Then
                        Debug.Print("Should not happen :-o")
                    End If
                Else
                    If Not MdeChargenFunctions.InsertCharge(_man, mdePos.Artikelnummer, chargennummer, verfallsdatum, "", "", 0, 0, DateTime.MinValue, Nothing, Errors) Then
                        Debug.Print("Should not happen :-o")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends ".n" to chargennummer, trying n from 1 up to 32766, the last value below
    ''' Short.MaxValue. It takes the first number that is free or already has the same expiry date.
    ''' For "C1" with C1.1 existing under another date and C1.2 free, the result is "C1.2". If every
    ''' counter is taken, chargennummer stays unchanged.
    ''' </summary>
    Public Shared Function CreateChargennummerMitZaehler(man As Mandant, artikelnummer As String, auspraegungId As Integer, chargennummer As String, verfallsdatum As DateTime, errors As ApplicationStateInfo) As String
        Dim urspruenglicheCharge As String
        Dim mitVarianten As Boolean
        Dim zaehler As Short
        Dim maxZaehler As Short
        Dim neueCharge As String

        Try
            urspruenglicheCharge = chargennummer
            mitVarianten = MdeChargenFunctions.ChargeMitArtikelVarianten(man)
            zaehler = 1
            maxZaehler = Short.MaxValue
            While zaehler < maxZaehler
                neueCharge = String.Format("{0}.{1}", chargennummer, zaehler.ToString())
                If Not MdeChargenFunctions.ChargeExists(man, artikelnummer, auspraegungId, neueCharge) Then
                    chargennummer = neueCharge
                    Exit While
                End If
                ' An existing suffixed charge with a matching expiry is reused, so repeated calls
                ' for the same date do not keep creating new suffixes.
                If DateTime.Compare(verfallsdatum, MdeChargenFunctions.ChargeGetVerfallsdatum(man, artikelnummer, auspraegungId, neueCharge)) = 0 Then
                    chargennummer = neueCharge
                    Exit While
                End If
                zaehler += 1S
            End While

            ' The new or reused number is cloned from the original charge with the requested
            ' expiry date.
            If Not MdeChargenFunctions.CloneCharge(man, artikelnummer, auspraegungId, urspruenglicheCharge, chargennummer, verfallsdatum) Then
                Debug.Print("Should not happen :-o")
            End If
            ' Records the original charge as the input of the new one, but only if that link is
            ' not already present.
            If Not MdeChargenFunctions.ChargenWareneinsatzVorhanden(man, artikelnummer, auspraegungId, chargennummer, artikelnummer, auspraegungId, urspruenglicheCharge) Then
                Dim eingefuegt As Boolean = MdeChargenFunctions.InsertWareneinsatzCharge(man, artikelnummer, auspraegungId, chargennummer, artikelnummer, auspraegungId, urspruenglicheCharge, "", DateTime.Now, "", "", 0)
            End If
            Return chargennummer
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
