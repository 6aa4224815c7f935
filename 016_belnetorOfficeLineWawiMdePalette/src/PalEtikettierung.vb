' Turns a captured MDE document into pallets. Handling-unit positions are paired with the article
' position before them, and each of that article's position references is split into pallets of a
' fixed quantity. If the document type names a follow-up type, a result document is also built
' with one position per pallet. After the in-memory work, one transaction on the main connection
' does the following: it runs the pallet manager, saves the result document, updates article
' master data and prepares printing, then commits or rolls back depending on errors and warnings.
' Initialize must run before Execute, because it reads the settings that the quantity and charge
' steps depend on.
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports BasicFunctions = belnetor.OfficeLine.Integration.BasicFunctions
Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten

Public Class PalEtikettierung
    Inherits MdeBuildBaseCore


#Region " Members "


    ''' <summary>
    ''' Declared WithEvents so the meter events it raises are passed on by the handlers at the end
    ''' of the class. It stays Nothing when no follow-up type is configured, and every
    ''' result-document step in Execute is then skipped.
    ''' </summary>
    Private WithEvents _mdeBelegResult As MDE.MdeBeleg

    ''' <summary>
    ''' Assigned only together with _mdeBelegResult, so Execute reads it only inside the branch
    ''' where the result document exists.
    ''' </summary>
    Private _behConfigResultBeleg As BehaviorConfiguration

    ''' <summary>
    ''' Created anew in each Execute. It issues every new pallet in MdePosRef2Paletten, and its
    ''' Execute call later in the transaction processes them.
    ''' </summary>
    Private _palManagerManuell As PalettenManagerManuell

    ''' <summary>
    ''' Holds every pallet created in this run, so Execute can clear IstInBestand on all of them
    ''' when the result type's stock effect is Verbraucht.
    ''' </summary>
    Private _palCache As PalettenCollection
    ''' <summary>
    ''' When True, the per-pallet quantity and label count come from the article master table
    ''' ELBELORArtikel. Otherwise they come from the captured position row in
    ''' abaMdeBelegePositionen.
    ''' </summary>
    Private _readStammdatenData As Boolean
    ''' <summary>
    ''' Any value above zero turns on charge creation for each processed position reference.
    ''' </summary>
    Private _createCharge As Short
#End Region

#Region " Public "

    ''' <summary>
    ''' Returns the base result, but always reads the setup string from the Command column of this
    ''' document type's row in abaMdeBelegarten and parses the two parameters from it.
    ''' </summary>
    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MDE.MdeBeleg, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        Initialize = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        Dim setup As String = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))))
        _readStammdatenData = ConversionHelper.ToBoolean(Expression.GetParameter(setup, "ReadStammdatenData"))
        _createCharge = ConversionHelper.ToInt16(Expression.GetParameter(setup, "CreateCharge"))

    End Function

    Public Overrides Sub Execute()

        Dim useTransaction As Boolean
        Dim ok As Boolean

        Try

            ' The follow-up document type. An empty value means no result document is built and
            ' pallets are only handed to the pallet manager.
            Dim zielKennzeichen As String = MdeBelegarten.MdeBelegArt(Man, MdeBeleg.MdeBelegKennzeichen).MdeFolgeBelegart
            If Not String.IsNullOrEmpty(zielKennzeichen) Then
                InitMdeBelegResult(zielKennzeichen)
                _behConfigResultBeleg = PalettenIntegrationFactory.CreateBehaviourConfig(Me.Man, TrackingEventType.MdeBeleg, _mdeBelegResult.MdeBelegKennzeichen, Me.Errors, _mdeBelegResult.Belegkennzeichen)
            End If

            '... Paletten Manager ermitteln
            _palManagerManuell = New PalettenManagerManuell(Me.Man, Me.Errors, TrackingEventType.MdeBeleg, MdeBeleg.MdeBelegKennzeichen, MdeBeleg.MdeBelID, MdeBeleg.MachineID, MyBase.AutoVerarbeiten)

            _palCache = New PalettenCollection(Me.Man, Nothing, Me.Errors)

            Dim artikelPos As MDE.MdeBelegPosition = Nothing

            ' The meter total is one step per position plus three for the fixed steps after the
            ' loop.
            OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionenAll.Count + 3))

            For i As Integer = 0 To MyBase.MdeBeleg.MdePositionenAll.Count - 1

                Dim xPos As MDE.MdeBelegPosition = MdeBeleg.MdePositionenAll.Item(i)

                ' Article positions without quantity are skipped too, so artikelPos keeps the last
                ' article that had a positive quantity.
                If xPos.Menge <= 0 Then Continue For

                Select Case xPos.lPosType
                    Case MDE.MdeEnum.aoMdePositionsTypen.Handlingseinheit

                        '... Annahmen:
                        '... Artikel immer vor der Handlingseinheit
                        If artikelPos Is Nothing OrElse artikelPos.Menge <= 0 Then Continue For

                        ' Base units per captured unit, taken before any deduction lowers Menge.
                        ' For example, MengeBasis 24 over Menge 2 gives 12. Menge is above zero
                        ' here because of the check above.
                        Dim divisor As Decimal = artikelPos.MengeBasis / artikelPos.Menge

                        ' Splitting into pallets lowers the Menge of the reference and of
                        ' artikelPos. A second handling unit after the same article therefore
                        ' finds Menge 0 and is skipped by the check above.
                        For Each mdePosRef As MDE.MdePositionReferenz In artikelPos.MdePosReferenzen

                            '... Chargen anlegen
                            CreateCharge(mdePosRef)

                            '... Die Information in der Positionsreferenz nehmen
                            artikelPos.Ladungstraeger = xPos.Ladungstraeger

                            ' Example: a reference with Menge 10 and 4 per pallet yields three
                            ' pallets holding 4, 4 and 2.
                            Dim Paletten As List(Of Palette) = MdePosRef2Paletten(mdePosRef, GetMengeProPalette(xPos, artikelPos), divisor)
                            'Nun da die Palette bekannt ist, wird eine Referenzierung in der neuen Position erstellt
                            If Not _mdeBelegResult Is Nothing Then
                                For Each pal As Palette In Paletten
                                    ' Each pallet gets its own result position, copied from the
                                    ' article with its quantities zeroed. AddPalette2MdePosRef
                                    ' then adds exactly that pallet's quantities back.
                                    Dim xPosResult As MDE.MdeBelegPosition = _mdeBelegResult.addPosition()
                                    xPosResult.CopyValues(artikelPos, False, True)
                                    xPosResult.MengeBasis = Decimal.Zero
                                    xPosResult.Menge = Decimal.Zero

                                    Dim PosRefResult As MDE.MdePositionReferenz = xPosResult.addMdePositionReferenz()
                                    PosRefResult.CopyValues(mdePosRef, False, True)
                                    PosRefResult.MengeBasis = Decimal.Zero
                                    PosRefResult.Menge = Decimal.Zero

                                    ' MdePosRef2Paletten adds exactly one position to each pallet,
                                    ' so index 0 is that pallet's only position.
                                    AddPalette2MdePosRef(pal.Positionen(0), PosRefResult)
                                Next

                            End If


                        Next

                    ' Remembered for the handling-unit positions that follow it in the list.
                    Case MDE.MdeEnum.aoMdePositionsTypen.Artikelposition

                        artikelPos = xPos

                End Select
                OnMeterUpdate(New TaskMeterUpdateEventArgs())
            Next

            '... Ok, alles was die Paletten Integration betrifft ist beendet.
            '... Kann der Beleg in die Warenwirtschaft verbucht werden?
            useTransaction = True
            ' The transaction starts only after all pallets are built in memory. useTransaction is
            ' set first so the Catch block knows a rollback is needed.
            Man.MainDevice.GenericConnection.BeginTransaction()

            OnMeterUpdate(New TaskMeterUpdateEventArgs())

            '... Welche Fehler wurden bislang gefunden?
            If Me.Errors.Count > 0 Then
                Me.Errors.CopyTo(MdeBeleg.Errors)
            End If

            '... infos and warnings can exist
            ok = (Not MyBase.AutoVerarbeiten Or Me.Errors.NumberOfWarnings = 0) And Me.Errors.NumberOfErrors = 0

            OnMeterUpdate(New TaskMeterUpdateEventArgs())

            If ok Then
                If Not _mdeBelegResult Is Nothing Then

                    ' Pallets are marked as out of stock before the pallet manager runs, so they
                    ' are processed in that state.
                    If _behConfigResultBeleg.LagerWirkung = PalettenEnum.PalLagerWirkung.Verbraucht Then
                        For Each pal As IPalette In _palCache
                            pal.IstInBestand = False
                        Next
                    End If

                    ' Runs before UpdatePalettenInBelegResult, which copies shipping unit, year
                    ' and StID from the pallets into the result references before the save.
                    _palManagerManuell.Execute()
                    UpdatePalettenInBelegResult()
                    OnMeterRemove(New EventArgs())

                    '... Neuen Beleg an die Komponete übergeben
                    _mdeBelegResult.Save(0, False)

                    If _mdeBelegResult.Errors.Count > 0 Then
                        _mdeBelegResult.Errors.CopyTo(MdeBeleg.Errors)
                    End If

                Else
                    _palManagerManuell.Execute()
                End If
            End If

            '... Stammdaten updaten
            UpdateStammDaten()

            '... Infos abholen
            ok = (Not MyBase.AutoVerarbeiten Or Me.Errors.NumberOfWarnings = 0) And Me.Errors.NumberOfErrors = 0
            If (ok) Then
                '... Druckt ohne Transaktion
                PrintPalettenPrepare()
                Man.MainDevice.GenericConnection.CommitTransaction()
            Else
                Man.MainDevice.GenericConnection.RollbackTransaction()
            End If
            useTransaction = False

        Catch ex As Exception
            ' useTransaction is reset after commit or rollback, so an exception at that point does
            ' not trigger a second rollback.
            If (useTransaction) Then Man.MainDevice.GenericConnection.RollbackTransaction()
            ok = False
            MdeBeleg.Errors.AppendError(25020, ex.Message)
        Finally
            ' The log entry and document status are written in every case. After an exception ok
            ' is False, so the status records a failure.
            MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, 0, 0, CType(0, Short), MdeBeleg.Belegdatum, 0, 0, Errors.GetDescriptionSummary())
            MdeProtokoll.Save()
            UpdateBelegStatus(ok, 0, "")
            SaveBelegStatus()

            OnMeterRemove(New EventArgs())
        End Try

    End Sub

#End Region

#Region " Privates "

    ''' <summary>
    ''' Identifies the captured position row by mandant, machine, session, document and position id.
    ''' Only MachineID is quoted because the other values are numeric.
    ''' </summary>
    Private Function GetClause(ByVal mdePos As MdeBelegPosition) As String

        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat("Mandant = {0}", Me.Man.Id)
        sb.AppendFormat(" AND MachineId = {0}", SqlStrings.ToSqlString(mdePos.MachineID))
        sb.AppendFormat(" AND SessionId = {0}", mdePos.SessionId)
        sb.AppendFormat(" AND MdeBelId = {0}", mdePos.MdeBelID)
        sb.AppendFormat(" AND MdeBelPosId = {0}", mdePos.MdeBelPosId)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Identifies the article master row by mandant and article number.
    ''' </summary>
    Private Function GetClause(ByVal artikelnummer As String) As String

        Dim sb As New System.Text.StringBuilder
        sb.AppendFormat("Mandant = {0}", Me.Man.Id)
        sb.AppendFormat(" AND Artikelnummer = {0}", SqlStrings.ToSqlString(artikelnummer))

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Reads the per-pallet quantity from the source chosen by _readStammdatenData. A result of
    ''' zero falls back to the article's captured quantity. Example: lookup 0 and Menge 7 give 7, so
    ''' each reference becomes one pallet of up to 7.
    ''' </summary>
    Private Function GetMengeProPalette(ByVal mdePos As MdeBelegPosition, ByVal mdeposArtikel As MdeBelegPosition) As Decimal
        Dim menge As New Decimal
        '... wenn die Stammdaten für den Kopierprozess stehen bleiben
        If (_readStammdatenData) Then
            menge = Man.MainDevice.GenericConnection.Lookup.GetDecimal("USER_VPVKUmrechnung", "ELBELORArtikel", Me.GetClause(mdeposArtikel.Artikelnummer), 1)
        Else
            menge = Man.MainDevice.GenericConnection.Lookup.GetDecimal("SollmengeHandelseinheitJePalette", "abaMdeBelegePositionen", Me.GetClause(mdePos), 1)
        End If
        '... Fallback nimm die Menge aus dem Mengenfeld 
        If (menge = 0) Then
            menge = mdeposArtikel.Menge
        End If

        Return menge

    End Function

    ''' <summary>
    ''' Label count per pallet, read from the same source choice as GetMengeProPalette. It is used
    ''' only when writing back master data.
    ''' </summary>
    Private Function GetEtikettenAnzahlProPalette(ByVal mdePos As MdeBelegPosition) As Integer
        'Am Office Line Device wie es in den anderen Integrationen auch passiert entsprechende Abfragen machen.
        If (_readStammdatenData) Then
            Return Man.MainDevice.GenericConnection.Lookup.GetInt32("USER_PalettenetikettAnzahl", "ELBELORArtikel", Me.GetClause(mdePos.Artikelnummer), 1)
        Else
            Return Man.MainDevice.GenericConnection.Lookup.GetInt32("PalettenEtikettAnzahl", "abaMdeBelegePositionen", Me.GetClause(mdePos), 1)
        End If
    End Function

    ''' <summary>
    ''' Per handling-unit row flag deciding whether its values are written back to the article
    ''' master.
    ''' </summary>
    Private Function IsUpdateStammdaten(ByVal mdePos As MdeBelegPosition) As Boolean
        'Am Office Line Device wie es in den anderen Integrationen auch passiert entsprechende Abfragen machen.
        Return Man.MainDevice.GenericConnection.Lookup.GetBoolean("MitUebernameInArtikelstamm", "abaMdeBelegePositionen", Me.GetClause(mdePos), True)
    End Function

    ''' <summary>
    ''' Pairs each handling unit with the position directly before it, but only when that one is an
    ''' article position. Unlike the Execute loop, this does not skip positions with zero quantity.
    ''' </summary>
    Private Sub UpdateStammDaten()

        For idx As Integer = 0 To MdeBeleg.MdePositionenAll.Count - 1
            Dim mdePos As MdeBelegPosition = MdeBeleg.MdePositionenAll(idx)

            Select Case mdePos.lPosType
                Case MDE.MdeEnum.aoMdePositionsTypen.Handlingseinheit
                    '... Artikel immer vor der Handlingseinheit
                    If idx = 0 Then Continue For
                    If Not IsUpdateStammdaten(mdePos) Then Continue For

                    Dim mdeposArtikel As MdeBelegPosition = MdeBeleg.MdePositionenAll.Item(idx - 1)
                    If mdeposArtikel.lPosType <> MDE.MdeEnum.aoMdePositionsTypen.Artikelposition Then
                        Continue For
                    End If

                    UpdateStammDaten(mdePos, mdeposArtikel)


            End Select
        Next


    End Sub

    ''' <summary>
    ''' Builds an UPDATE containing only the fields that have values. Each field starts with a
    ''' comma, and the leading one is removed at the end.
    ''' </summary>
    Private Sub UpdateStammDaten(ByVal mdePos As MdeBelegPosition, ByVal mdePosArtikel As MdeBelegPosition)

        If (mdePos.lPosType <> MDE.MdeEnum.aoMdePositionsTypen.Handlingseinheit) Then
            Return
        End If

        Dim _sb As New System.Text.StringBuilder()

        Dim etikettenAnzahl As Integer = GetEtikettenAnzahlProPalette(mdePos)
        ' Always read from the captured position row, whatever _readStammdatenData says.
        Dim menge As Decimal = Man.MainDevice.GenericConnection.Lookup.GetDecimal("SollmengeHandelseinheitJePalette", "abaMdeBelegePositionen", Me.GetClause(mdePos), 1)

        ' When there is no label count, no carrier and no quantity, there is nothing to write.
        If etikettenAnzahl = 0 And String.IsNullOrEmpty(mdePos.Ladungstraeger) And menge = 0 Then
            Return
        End If

        _sb.Append(" UPDATE ELBELORArtikel SET ")

        If (etikettenAnzahl > 0) Then
            _sb.AppendFormat(", USER_PalettenetikettAnzahl = {0}", etikettenAnzahl)
        End If

        If (Not String.IsNullOrEmpty(mdePos.Ladungstraeger)) Then
            _sb.AppendFormat(", USER_PalettenLadungstraeger = {0}", SqlStrings.ToSqlString(mdePos.Ladungstraeger))
        End If

        If menge > 0 Then
            ' Str always writes a period as the decimal separator, whatever the culture, and puts
            ' a leading space before positive numbers.
            _sb.AppendFormat(", USER_VPVKUmrechnung = {0}", Str(menge))
        End If


        _sb.AppendFormat(" WHERE Mandant = {0} AND Artikelnummer = {1}", Me.Man.Id, SqlStrings.ToSqlString(mdePosArtikel.Artikelnummer))
        ' Example: with only the quantity set, " UPDATE ELBELORArtikel SET , USER_VPVKUmrechnung =
        ' 12" loses the comma after SET.
        Man.MainDevice.GenericConnection.ExecuteNonQuery(_sb.ToString().Replace(" UPDATE ELBELORArtikel SET ,", " UPDATE ELBELORArtikel SET "))

    End Sub

    ''' <summary>
    ''' Consumes the reference pallet by pallet until its Menge reaches zero. faktor converts each
    ''' pallet's quantity to base units, so 4 units times 12 gives MengeBasis 48.
    ''' </summary>
    Private Function MdePosRef2Paletten(ByVal mdePosRef As MdePositionReferenz, ByVal mengeProPalette As Decimal, ByVal faktor As Decimal) As List(Of Palette)

        Dim palCollection As New List(Of Palette)
        Dim pal As Palette

        '... Welchen Wert nimmt mengeProPalette?
        '... Je nach Mengenart die korrekte Formatierung nehmen
        If mdePosRef.Parent.MengeArt = 1 Then
            mengeProPalette = Decimal.Round(mengeProPalette, mdePosRef.Parent.DezimalstellenVK)
        ElseIf mdePosRef.Parent.MengeArt = 3 Then
            mengeProPalette = Decimal.Round(mengeProPalette, mdePosRef.Parent.DezimalstellenLager)
        ElseIf mdePosRef.Parent.MengeArt = 2 Then
            mengeProPalette = Decimal.Round(mengeProPalette, mdePosRef.Parent.DezimalstellenVK)
        Else
            mengeProPalette = Decimal.Round(mengeProPalette, mdePosRef.Parent.DezimalstellenBasis)
        End If

        While mdePosRef.Menge > 0
            ' The last pallet takes whatever is left, below the full per-pallet quantity.
            If mdePosRef.Menge < mengeProPalette Then
                mengeProPalette = mdePosRef.Menge
            End If

            '... Zur Sicherheit testen
            If mengeProPalette = 0 Then
                mengeProPalette = mdePosRef.Menge
            End If

            '... Die Menge für die Palettenposition ermitteln
            Dim lagerPos As LagerPosition = Me.Deduct(mdePosRef, mengeProPalette)
            lagerPos.MengeBasis = lagerPos.Menge * faktor

            '... aktuelle Palette ermitteln
            pal = _palManagerManuell.GetNewPalette("", 0, 0)
            pal.LagerplatzID = mdePosRef.Parent.LagerplatzID

            ' A production order is set only when the source document has a positive FaBelID.
            If mdePosRef.Parent.Parent.FaBelID > 0 Then
                pal.ProdAuftragNummer = mdePosRef.Parent.Parent.FaBelID
            End If

            pal.HergestelltVonBenutzer = BasicFunctions.Mitarbeiternummer(Man, mdePosRef.Parent.Parent.MdeErfasser)

            '... Paletten Position anlegen
            Dim palPos As PalettePosition = pal.AddPosition(0)
            PalettePositionDataProvider.SetArtikel(Man, palPos, mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID, Nothing, Nothing, Nothing, Nothing)
            palPos.SetMenge(lagerPos, Nothing)

            '... Kopieren der Ladungstraegernummer innerhab der Palettens
            If Not String.IsNullOrEmpty(mdePosRef.Parent.Ladungstraeger) Then
                PalettenDataProvider.SetLadungstraeger(Man, pal, mdePosRef.Parent.Ladungstraeger)
            End If

            '... Und die Daten aus dem Lagerplatz entsprechend verteilen
            _palCache.Add(pal)
            Me.ZielPaletten.Add(pal)

            '... Interne List
            palCollection.Add(pal)

        End While

        Return palCollection

    End Function

    ''' <summary>
    ''' Takes up to menge from the reference and lowers the parent position by the same amount.
    ''' Charges and serial numbers are split for that amount. A zero amount returns an empty
    ''' LagerPosition and leaves the reference untouched.
    ''' </summary>
    Private Function Deduct(ByVal mdePosRef As MdePositionReferenz, ByVal menge As Decimal) As LagerPosition

        Dim relPos As New LagerPosition

        If menge = Decimal.Zero Then Return relPos

        If mdePosRef.Menge < menge Then
            menge = mdePosRef.Menge
        End If
        relPos.Menge = menge

        mdePosRef.Menge -= menge
        mdePosRef.Parent.Menge -= menge
        relPos.ChargenCollection = Deduct(mdePosRef.Chargen, menge)
        relPos.SeriennummernEintraege = Deduct(mdePosRef.Seriennummern, menge)

        Return relPos

    End Function

    ''' <summary>
    ''' Consumes charges in collection order, skipping empty ones. Example: charges A 3 and B 5,
    ''' taking 4, return A 3 and B 1, leaving A 0 and B 4. If the charges hold less than menge, less
    ''' is returned.
    ''' </summary>
    Private Function Deduct(ByVal chargen As ChargenEintragCollection, ByVal menge As Decimal) As ChargenEintragCollection

        Dim ret As New ChargenEintragCollection
        Dim fertig As Boolean

        If chargen Is Nothing Then Return ret
        If chargen.Count = 0 Then Return ret

        fertig = False

        For Each quelleCharge As ChargenEintrag In chargen

            If quelleCharge.Menge <= Decimal.Zero Then
                Continue For
            End If

            '... Zielcharge instanzieren
            Dim zielCharge As New ChargenEintrag
            zielCharge.Charge = quelleCharge.Charge

            If (quelleCharge.Menge >= menge) Then
                fertig = True
                zielCharge.Menge = menge
            Else
                zielCharge.Menge = quelleCharge.Menge
                menge -= quelleCharge.Menge
            End If

            quelleCharge.Menge -= zielCharge.Menge
            ret.Add(zielCharge)

            '... raus aus der Schleife
            If fertig Then Exit For

        Next

        Return ret

    End Function

    ''' <summary>
    ''' Takes one serial number per unit, starting from the end, and removes each one from the
    ''' source. Example: menge 2 with S1, S2, S3 returns S3 and S2 and leaves S1.
    ''' </summary>
    Private Function Deduct(ByVal serNrn As SeriennummernEintragCollection, ByVal menge As Decimal) As SeriennummernEintragCollection

        Dim ret As New SeriennummernEintragCollection
        Dim _summeMenge As Decimal

        If serNrn Is Nothing Then Return ret
        If serNrn.Count = 0 Then Return ret

        '... ACHTUNG: serialnummer wird von hinten kommissioniert
        For i As Integer = serNrn.Count - 1 To 0 Step -1

            Dim zielSerialNummer As New SeriennummernEintrag
            zielSerialNummer.Seriennummer = serNrn(i).Seriennummer
            _summeMenge += 1
            ret.Add(zielSerialNummer)
            serNrn.RemoveAt(i)
            If menge = _summeMenge Then Exit For

        Next

        Return ret

    End Function

    ''' <summary>
    ''' The result document copies the source header. Its type is set again after CopyValues so it
    ''' ends up with the follow-up type regardless of what was copied.
    ''' </summary>
    Private Sub InitMdeBelegResult(ByVal zielKennzeichen As String)

        _mdeBelegResult = New MDE.MdeBeleg
        _mdeBelegResult.Initialize(Man, MdeBeleg.Belegjahr, zielKennzeichen)
        _mdeBelegResult.CopyValues(MdeBeleg, False, True)
        _mdeBelegResult.MdeBelegKennzeichen = zielKennzeichen

    End Sub

    ''' <summary>
    ''' The result reference and its position start at zero, so after this call their quantities
    ''' equal the pallet position's. The added link record ties the reference to the pallet
    ''' position.
    ''' </summary>
    Private Sub AddPalette2MdePosRef(ByVal palettePos As PalettePosition, ByVal mdePosRef As MDE.MdePositionReferenz)

        '... Sicherstellen, daß die Mengen immer positiv bleiben
        mdePosRef.Menge += palettePos.Menge
        mdePosRef.MengeBasis += palettePos.MengeBasis
        mdePosRef.Parent.Menge += palettePos.Menge
        mdePosRef.Parent.MengeBasis += palettePos.MengeBasis

        '... Referenz auf die Chargeneinträge
        For Each c As Charge In palettePos.Chargen
            ' Each charge of the pallet position is cast to ChargenEintrag before it is added to
            ' the reference.
            mdePosRef.Chargen.Add(CType(c, ChargenEintrag))
        Next

        For Each s As SeriennummernEintrag In palettePos.Seriennummern
            mdePosRef.Seriennummern.Add(s)
        Next

        '... Referenz einer Palette zu einer Position anlegen
        Dim palrel As MDE.MdePositionRefPal = mdePosRef.AddMdePositionPalette("", 0, 0, 0)
        palrel.PalettePosition = palettePos

    End Sub

    ''' <summary>
    ''' Runs after the pallet manager and before the save. It copies shipping unit, year and StID
    ''' from each linked pallet into the link record.
    ''' </summary>
    Private Sub UpdatePalettenInBelegResult()

        For Each mdePos As MDE.MdeBelegPosition In _mdeBelegResult.MdePositionenAll
            For Each mdePosRef As MDE.MdePositionReferenz In mdePos.MdePosReferenzen
                For Each mdePosRefPal As MDE.MdePositionRefPal In mdePosRef.MdePosRefPaletten
                    mdePosRefPal.Versandeinheit = mdePosRefPal.Palette.Versandeinheit
                    mdePosRefPal.Belegjahr = mdePosRefPal.Palette.Belegjahr
                    mdePosRefPal.StID = mdePosRefPal.PalettePosition.StID
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Runs once per article reference in Execute, but only when CreateCharge was configured above
    ''' zero.
    ''' </summary>
    Private Sub CreateCharge(ByVal mdePosRef As MDE.MdePositionReferenz)
        If (_createCharge <= 0) Then
            Return
        End If
        '... neu erstelle Charge anlegen
        MDE.MdeChargenFunctions.CreateCharge(Me.Man, mdePosRef)
    End Sub

    ''' <summary>
    ''' Passes the result document's meter events, such as those raised during its Save, on to this
    ''' object's own meter.
    ''' </summary>
    Private Sub _mdeBelegResult_MeterInit(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs) Handles _mdeBelegResult.MeterInit
        OnMeterInit(e)
    End Sub

    Private Sub _mdeBelegResult_MeterRemove(ByVal sender As Object, ByVal e As System.EventArgs) Handles _mdeBelegResult.MeterRemove
        OnMeterRemove(e)
    End Sub

    Private Sub _mdeBelegResult_MeterUpdate(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs) Handles _mdeBelegResult.MeterUpdate
        OnMeterUpdate(e)
    End Sub

#End Region

End Class
