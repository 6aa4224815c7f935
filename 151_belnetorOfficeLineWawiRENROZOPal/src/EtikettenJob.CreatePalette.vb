' Builds a pallet record for the current label print job, or refreshes an existing one, and stores
' it with its release status and the job's running quantity totals. CreatePalette checks the job
' state and works out or parses the shipping unit number. It then loads or creates the pallet
' through PalettenManager, fills the header from the job's fields, and sets the article and
' quantity on the first position. It also settles which load carrier and layer separators the
' pallet gets. After the header and the position pass validation and recalculation, it opens a
' transaction on the mandant's main connection, runs PalettenManager.ExecuteAfterOL, writes the
' release status, adds the quantity to the job's actual quantity and may set the scan date. It
' then commits and raises PaletteCreated, while any exception is logged into Errors, makes the
' call return False, and leads the Finally block to roll back an uncommitted transaction.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.abaEnum
Imports belnetor.Sage100.Integration.Data

Partial Public Class EtikettenJob

#Region " Methods "

    ' ------------------------------------------------
    ' neue Palette anlegen
    ' ------------------------------------------------
    ' 01.07.2010
    ' 06.07.2010 	Auslagerung von Result + Calc-Funktionen in der Palatte
    ' 03.02.2021	Neu Berücksichtigung der Mengen vom aktuellen Job
    Public Function CreatePalette(ByVal bNichtAktiveDruckjobs As Boolean,
                                  ByVal bUpdatePalette As Boolean,
                                  Optional ByRef sNVE As String = "",
                                  Optional ByRef nBelegJahr As Short = 0,
                                  Optional ByVal dtHerstellungsdatum As Date = #12/30/1899#,
                                  Optional ByVal oChargen As ChargenCollection = Nothing,
                                  Optional ByVal oSerienNr As SeriennummernEintragCollection = Nothing,
                                  Optional ByVal cMengeBasisManuell As Decimal = 0,
                                  Optional lAnzahlIEKartonProLageManuell As Integer = 0,
                                  Optional lAnzahlLagenManuell As Integer = 0,
                                  Optional bIstAnbruchPalette As Boolean = False,
                                  Optional sLfdNummerInFa As String = "0",
                                  Optional lSchichtId As Integer = 0,
                                  Optional oLadungstraeger As Ladungstraeger = Nothing,
                                  Optional colLagentrenner As LadungstraegerCollection = Nothing,
                                  Optional colUserDefinedPropertiesPal As UserDefinedFieldCollection = Nothing,
                                  Optional colUserDefinedPropertiesPalPos As UserDefinedFieldCollection = Nothing
                                 ) As Boolean

        ' Set only once BeginTransaction has run and reset right after the commit, so the Finally
        ' block rolls back on every early Return or exception inside the transaction but never
        ' after a successful commit.
        Dim bTransStarted As Boolean = False
        ' Checked once per call: when abaPalettenPos carries the USER_MengeKg column, existing
        ' positions are cleared before refilling unless a manual base quantity is passed, so that
        ' all quantities refer to the first position only.
        Dim bMengeInPositionenVorhanden As Boolean = Integration.BasicFunctions.FieldExist(_man, "USER_MengeKg", "abaPalettenPos")

        Try
            ' Without a positive job id the pallet cannot be linked through PalettenEtikettenJob
            ' and the job's actual quantity cannot be updated, so the call fails without adding an
            ' error.
            If _jobId <= 0 Then
                Return False
            End If

            ' nBelegJahr is ByRef, so the caller gets back the year actually used: zero or a
            ' negative value becomes the mandant's current year.
            If nBelegJahr <= 0 Then nBelegJahr = Integration.BasicFunctions.ManJahr

            If IstBeendet = True Then
                ' The exception is caught by the outer Catch, logged into Errors and turned into a
                ' False return, as with every other Throw in this function.
                Throw New OfficeLineException(My.Resources.ErrorFaNichtGefunden)
            End If

            ' Datum auf gültigkeit prüfen
            If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(dtHerstellungsdatum) = False Then
                ' Any date that IsValidDateTime rejects is replaced by the current time; the
                ' header assignment further down also maps the value 1/1/1900 noon to the current
                ' time.
                dtHerstellungsdatum = Now
            End If

            ' Job muss aktiv sein, nur wenn nicht Anbruchpalette erzeugt wird
            If bNichtAktiveDruckjobs = False Then
                ' Release of the job is required only when bNichtAktiveDruckjobs is False; callers
                ' that must create pallets for jobs that are not released pass True.
                If IstFreigegeben = False Then
                    Throw New OfficeLineException(My.Resources.ErrorFaNichtGefunden)
                End If
            End If

            ' Nummernkreis für Versandeinheit ermitteln
            Dim lNummernkreis As Integer = ConversionHelper.ToInt32(NveNummernkreis)

            ' Werte out of Job and checks
            If _chargenpflicht > 0 And oChargen Is Nothing Then
                ' A job with _chargenpflicht above zero needs a batch collection, but only Nothing
                ' fails here: an empty, non-null collection passes and simply merges no batches
                ' later.
                Throw New OfficeLineException(My.Resources.ErrorChargeNichtAngegeben)
            End If

            Dim nNVE As Integer
            ' With no shipping unit given, the next pallet number is drawn from the counter of the
            ' active workstation, falling back to Arbeitsplatz, and is formatted with the number
            ' range into sNVE, which goes back to the caller by reference. With a shipping unit
            ' given, the number is derived back from it, so PalId and Versandeinheit stay
            ' consistent.
            If String.IsNullOrEmpty(sNVE) Then
                If Info.IsNullOrEmpty(ArbeitsplatzAktiv) = False Then
                    nNVE = BasicFunctions.GetNextPalettennummer(_man, ConversionHelper.ToInt16(ArbeitsplatzAktiv), Nothing, False, Errors)
                Else
                    nNVE = BasicFunctions.GetNextPalettennummer(_man, ConversionHelper.ToInt16(Arbeitsplatz), Nothing, False, Errors)
                End If
                sNVE = BasicFunctions.PalettenID2Versandeinheit(_man, nNVE, lNummernkreis)
            Else
                nNVE = ConversionHelper.ToInt32(BasicFunctions.Versandeinheit2Palettennummer(_man, sNVE))
            End If

            Dim sMaschinennummer As String
            ' Same preference as for the pallet counter: the active workstation wins over the
            ' job's configured one, and the chosen value is stored as the pallet's machine number.
            If Info.IsNullOrEmpty(ArbeitsplatzAktiv) = False Then
                sMaschinennummer = ArbeitsplatzAktiv
            Else
                sMaschinennummer = Arbeitsplatz
            End If

            ' Arbeitsplatzname bestimmen
            Dim nVon As Short = ConversionHelper.ToInt16(Right(sMaschinennummer, 2))

            ' Get Palette record
            Dim paletteE As Palette
            ' An existing pallet may only be reused when bUpdatePalette is set. Otherwise error
            ' 25020 names it as "shipping unit:year" and nothing is written.
            If PalettenDataProvider.PaletteExists(_man, sNVE, nBelegJahr) = True Then
                ' handelt es sich um eine neue Palette
                If bUpdatePalette = False Then
                    Errors.AppendError(25020, String.Format(My.Resources.ErrorPaletteBereitsVorhanden, String.Format("{0}:{1}", sNVE, nBelegJahr)))
                    Return False
                End If
                paletteE = PalettenManager.GetPaletteStamm(sNVE, nBelegJahr)
            Else
                paletteE = PalettenManager.GetNewPalette(sNVE, nBelegJahr, nVon)
            End If

            ' The manager's errors are copied and then cleared, because the later check after
            ' ExecuteAfterOL counts PalettenManager.Errors, and stale entries would make that
            ' check fail.
            If paletteE Is Nothing Then
                PalettenManager.Errors.CopyTo(Errors)
                PalettenManager.Errors.Clear()
                Return False
            End If

            ' Alle Mengen beziehen sich auf die erste Position in der Palette P1-20080605 Issue 4298
            If bMengeInPositionenVorhanden Then
                ' Clearing the positions makes the code below add a fresh first position; with a
                ' manual base quantity the existing first position is kept and only its quantity
                ' is reset.
                If cMengeBasisManuell = 0 Then
                    paletteE.Positionen.Clear()
                End If
            End If

            ' Palette bestücken
            With paletteE
                ' The header receives the numeric pallet number that belongs to the shipping unit
                ' string determined above.
                .PalId = nNVE

                ' Vector fertig setzen, damit der Nummernlog synchronisiert ist
                .RFIDGenerate()
                ' Any transport unit assignment is removed, which also applies when an existing
                ' pallet is being updated.
                .Transporteinheit = Nothing

                ' Standardlagerplatz des Artikels setzen
                .ZielLagerplatzId = ZielLagerplatzId

                ' 14.12.2009 #4639: Zieltraeger ist der Lagerplatz, also entweder ej2lager.LP.LPID oder LPID des LP aktuelle Palette
                .LagerplatzID = ZielLagerplatzId

                ' Geht noch nicht direkt in Bestand
                .IstInBestand = False

                ' optionales Herstellungsdatum
                .Herstellungsdatum = ConversionHelper.ToDateTime(IIf(dtHerstellungsdatum = #1/1/1900 12:00:00 PM#, Now, dtHerstellungsdatum))

                ' Bezug zum Druckjob
                .ProdAuftragNummer = FaId
                .PpsVkVerursacherBelPosId = PpsVkVerursacherBelPosId
                .PalettenEtikettenJob = _jobId


                ' Maschinennummer des Auftrags setzen
                .MaschinenNummer = sMaschinennummer

                ' Schichtingsschlüssel laden
                Dim nAuftragSchichtId As Integer = lSchichtId
                ' The shift comes from the explicit lSchichtId, else from the job's SchichtId. If
                ' that id is positive but bInit fails or throws, the shift fields keep their
                ' previous values; on a new pallet that means unset. Only when neither id is
                ' positive are the mandant's current shift id, type and number used.
                If nAuftragSchichtId <= 0 Then
                    nAuftragSchichtId = SchichtId
                End If
                If (nAuftragSchichtId > 0) Then
                    Dim schichtE As New Basic.Schicht
                    Try
                        If (schichtE.bInit(_man, nAuftragSchichtId) = True) Then
                            .SchichtId = nAuftragSchichtId
                            .Schichtart = schichtE.Schichtart
                            .Schichtnummer = schichtE.Schichtnummer
                        End If
                        schichtE = Nothing
                    Catch ex As Exception
                        ' void
                    End Try
                Else
                    .SchichtId = Basic.BasicFunctions.CurrentSchichtID(_man)
                    .Schichtart = Basic.BasicFunctions.CurrentSchichtArt(_man)
                    .Schichtnummer = Basic.BasicFunctions.CurrentSchichtNummer(_man)
                End If

                ' The producing site comes from a mandant-wide property and falls back to the
                ' connection name; it is mirrored into USER_Betrieb, and the empty Catch covers
                ' pallets without that user field.
                .HergestelltVon = _man.PropertyManager.PropertiesAllUsers.GetString(250203921, "")
                If String.IsNullOrWhiteSpace(.HergestelltVon) Then
                    .HergestelltVon = CType(_man, Mandant).ConnectionName
                End If

                Try
                    .UserDefinedProperty("USER_Betrieb") = .HergestelltVon
                Catch ex As Exception
                    ' void
                End Try

                ' The job's employee is preferred; without one, the employee number of the
                ' logged-in user is looked up.
                .HergestelltVonBenutzer = Mitarbeiter
                If String.IsNullOrWhiteSpace(.HergestelltVonBenutzer) Then
                    .HergestelltVonBenutzer = Integration.BasicFunctions.Mitarbeiternummer(_man, _man.Benutzer.Name)
                End If

                ' Customer and supplier data are copied unconditionally from the job, so an update
                ' overwrites whatever the pallet held before.
                .KundeAdressNummer = KundeAdressNummer
                .Kunde = Kunde
                .KundeAnrede = KundeAnrede
                .KundeName1 = KundeName1
                .KundeName2 = KundeName2
                .KundeZusatz = KundeZusatz
                .KundeILN = KundeIln
                .KundeMatchcode = KundeMatchcode
                .KundeStrasse = KundeStrasse
                .KundeLand = KundeLand
                .KundePlz = KundePlz
                .KundeOrt = KundeOrt
                .VorIdVk = VorIdVk
                .BelIdVk = BelIdVk
                .BelegnummerVk = BelegnummerVk

                .LieferantAdressNummer = LieferantAdressNummer
                .Lieferant = Lieferant
                .LieferantAnrede = LieferantAnrede
                .LieferantName1 = LieferantName1
                .LieferantName2 = LieferantName2
                .LieferantZusatz = LieferantZusatz
                .LieferantILN = LieferantIln
                .LieferantMatchcode = LieferantMatchcode
                .LieferantStrasse = LieferantStrasse
                .LieferantLand = LieferantLand
                .LieferantPlz = LieferantPlz
                .LieferantOrt = LieferantOrt
                .VorIdEk = VorIdEk
                .BelIdEk = BelIdEk
                .BelegnummerEk = BelegnummerEk

                ' Every created or updated pallet ends up active, not deleted and not yet scanned,
                ' whatever its previous flags were.
                .IstAnbruchPalette = bIstAnbruchPalette
                .IstScanVerarbeitet = False
                .IstGeloescht = False
                .Aktiv = True

                ' Add Custom Properties to the pallet header
                If Not colUserDefinedPropertiesPal Is Nothing Then
                    ' Only field names that already exist on the pallet header are copied; unknown
                    ' names are ignored without an error.
                    For Each field As UserDefinedField In colUserDefinedPropertiesPal
                        If paletteE.UserProperties.Contains(field.Name) Then
                            paletteE.UserProperties(field.Name).Value = field.Value
                        End If
                    Next
                End If

                'Benutzerfelder aus Fertigungsauftrag in Palettenkopf kopieren
                If .ProdAuftragNummer > 0 Then
                    ' This block runs after the caller's header fields have been applied, so
                    ' production order values overwrite caller values of the same name. Every user
                    ' field of "Fertigungsauftrag" that also exists on the pallet is read from the
                    ' matching KHKPPSFaBelege row, and the ids are concatenated into the SQL as
                    ' numbers.
                    Dim faBelegUserDefinedFields As UserDefinedFieldCollection = _man.UserDefinedFieldManager.GetUserDefinedFields("Fertigungsauftrag")
                    Dim sql As New Text.StringBuilder
                    sql.Append("SELECT * FROM KHKPPSFaBelege ")
                    sql.AppendFormat(" WHERE Mandant = {0} AND BelId = {1}", _man.Id, .ProdAuftragNummer)
                    Using reader As Renlarex.OfficeLine.Data.IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                        While reader.Read
                            ' Add Custom Properties to the pallet header
                            For Each field As UserDefinedField In faBelegUserDefinedFields
                                If .UserProperties.Contains(field.Name) Then
                                    .UserProperties(field.Name).Value = reader.Item(field.Name)
                                End If
                            Next
                        End While
                    End Using


                End If

            End With

            ' Basistabelle schreiben
            If paletteE.Validate(Nothing, Nothing) = False Then
                ' The header is validated before the position is touched; no transaction exists
                ' yet, so a failure here leaves the database untouched.
                paletteE.Errors.CopyTo(Errors)
                Return False
            End If

            ' Eine neue Position anlegen
            Dim palettePosE As PalettePosition
            ' Only the first position is ever filled: it is either added fresh or reused with its
            ' quantity reset.
            If paletteE.Positionen.Count = 0 Then
                palettePosE = paletteE.AddPosition(0)
            Else
                palettePosE = paletteE.Positionen(0)
                palettePosE.ResetMenge()
            End If

            ' Artikel setzen
            If _config Is Nothing Then
                ' Without a configuration object, the article is set from the job's article number
                ' and variant id; otherwise the configuration decides.
                PalettePositionDataProvider.SetArtikel(_man, palettePosE, Artikelnummer, AuspraegungId, Nothing, Nothing, Nothing, Nothing)
            Else
                PalettePositionDataProvider.SetArtikel(_man, palettePosE, _config, Nothing, Nothing, Nothing)
            End If

            ' Load carrier precedence: first the parameter, if it has a Kennzeichen, then the
            ' job's carrier, if it has one, otherwise none. A clone bound to this pallet replaces
            ' the existing carrier only when the two are not Equals.
            If Not oLadungstraeger Is Nothing AndAlso Not Info.IsNullOrEmpty(oLadungstraeger.Kennzeichen) Then
                If paletteE.Ladungstraeger Is Nothing Then
                    paletteE.Ladungstraeger = oLadungstraeger.Clone(paletteE)
                Else
                    ' geminsame Indizierung 
                    If Not paletteE.Ladungstraeger Is Nothing AndAlso Not paletteE.Ladungstraeger.Equals(oLadungstraeger) Then
                        ' The old carrier is cleared before the replacement is assigned.
                        paletteE.Ladungstraeger.Clear()
                        paletteE.Ladungstraeger = Nothing
                        paletteE.Ladungstraeger = oLadungstraeger.Clone(paletteE)
                    End If
                End If
            Else
                If Not Ladungstraeger Is Nothing AndAlso Not Info.IsNullOrEmpty(Ladungstraeger.Kennzeichen) Then
                    If paletteE.Ladungstraeger Is Nothing Then
                        paletteE.Ladungstraeger = Ladungstraeger.Clone(paletteE)
                    Else
                        ' gemeinsame Indizierung 
                        If Not paletteE.Ladungstraeger Is Nothing AndAlso Not paletteE.Ladungstraeger.Equals(Ladungstraeger) Then
                            paletteE.Ladungstraeger.Clear()
                            paletteE.Ladungstraeger = Nothing
                            paletteE.Ladungstraeger = Ladungstraeger.Clone(paletteE)
                        End If
                    End If
                Else
                    ' Neither source supplies a carrier with a Kennzeichen, so a carrier left over
                    ' from an updated pallet is dropped.
                    If Ladungstraeger Is Nothing OrElse (Not Ladungstraeger Is Nothing AndAlso Info.IsNullOrEmpty(Ladungstraeger.Kennzeichen)) Then
                        If Not paletteE.Ladungstraeger Is Nothing Then
                            ' entfernen
                            paletteE.Ladungstraeger = Nothing
                        End If
                    End If
                End If
            End If

            ' Also covers a kept carrier that Equals the source but has no Kennzeichen; a pallet
            ' must have either a carrier with a Kennzeichen or none at all.
            If Not paletteE.Ladungstraeger Is Nothing AndAlso Info.IsNullOrEmpty(paletteE.Ladungstraeger.Kennzeichen) Then
                ' entfernen
                paletteE.Ladungstraeger = Nothing
            End If

            ' Alle Ladungsträger mit Ladungsträgertyp = Palettentyp auf Basis Palettenanzahl inititialisieren
            If paletteE.Ladungstraeger Is Nothing Then
                ' When no carrier is set, InitLadungstraegerCyreren is called with the pallet's
                ' production order number and the pallet itself.
                LadungstraegerBaseDataProvider.InitLadungstraegerCyreren(_man, paletteE.ProdAuftragNummer, paletteE)
            End If

            ' Namensdopplungen kommen vor ! (gleiche Kennzeichen auf unterschiedlichen Seiten)
            If Not colLagentrenner Is Nothing Then
                ' Layer separators follow the same precedence (parameter, then job), but unlike
                ' carriers nothing is removed when neither is given, so an updated pallet keeps
                ' its existing separators.
                If paletteE.Lagentrenner Is Nothing Then
                    paletteE.Lagentrenner = colLagentrenner.Clone(paletteE)
                Else
                    ' gemeinsame Indizierung 
                    If Not paletteE.Lagentrenner Is Nothing AndAlso Not paletteE.Lagentrenner.Equals(colLagentrenner) Then
                        paletteE.Lagentrenner.Clear()
                        paletteE.Lagentrenner = colLagentrenner.Clone(paletteE)
                    End If
                End If
            Else
                If Not Lagentrenner Is Nothing Then
                    If paletteE.Lagentrenner Is Nothing Then
                        paletteE.Lagentrenner = Lagentrenner.Clone(paletteE)
                    Else
                        ' gemeinsame Indizierung 
                        If Not paletteE.Lagentrenner Is Nothing AndAlso Not paletteE.Lagentrenner.Equals(Lagentrenner) Then
                            paletteE.Lagentrenner.Clear()
                            paletteE.Lagentrenner = Lagentrenner.Clone(paletteE)
                        End If
                    End If
                End If
            End If

            If Not paletteE.Lagentrenner Is Nothing Then
                ' Runs backwards so that Remove never shifts entries not yet visited; with three
                ' entries, removing index 2 leaves indices 1 and 0 unchanged.
                For i As Integer = paletteE.Lagentrenner.Count - 1 To 0 Step -1
                    Dim LT As Ladungstraeger = DirectCast(paletteE.Lagentrenner(i), Ladungstraeger)
                    ' Eistrag entfernen
                    If Not LT Is Nothing Then
                        If Info.IsNullOrEmpty(LT.Kennzeichen) Then
                            paletteE.Lagentrenner.Remove(LT)
                        End If
                    End If
                Next
            End If

            With palettePosE
                ' Bezeichnung setzen
                .Bezeichnung1 = Bezeichnung1
                .Bezeichnung2 = Bezeichnung2
                .ReferenzArtikelnummer = ReferenzArtikelnummer
                .AnzahlIEKartonProLage = AnzahlIEKartonProLage
                .AnzahlLagen = AnzahlLagen

                ' Manuell gesetzte Lagenanzahl bzw. Anzahl Einzelpackungen pro Lage 
                ' uebernehmen 11.04.2008
                If lAnzahlIEKartonProLageManuell <> 0 Then
                    .AnzahlIEKartonProLage = lAnzahlIEKartonProLageManuell
                End If
                If lAnzahlLagenManuell <> 0 Then
                    .AnzahlLagen = lAnzahlLagenManuell
                End If

                ' Four decimal places is only the starting value, since every accepted Mengeart
                ' replaces it; the base quantity is the job's MengeBasis unless a nonzero manual
                ' value is given.
                Dim cMengeBasis As Decimal = 0
                Dim cMenge As Decimal = 0
                Dim cUmrechnung As Decimal = Decimal.One
                Dim nNks As Short = 4

                If cMengeBasisManuell = 0 Then
                    cMengeBasis = MengeBasis
                Else
                    cMengeBasis = cMengeBasisManuell
                End If

                ' Mengeart ermitteln
                Select Case Mengeart
                    ' The factor is chosen by quantity type. For packaging quantities it is the
                    ' sales factor times the packaging factor, so 2 and 5 give a factor of 10
                    ' passed to Transform together with the packaging decimal places.
                    Case abaMengeart.Basismenge
                        cUmrechnung = 1
                        nNks = MengeBasisNks
                    Case abaMengeart.Verkaufsmenge
                        cUmrechnung = MengeVkUmrechnung
                        nNks = MengeVkNks
                    Case abaMengeart.Verpackungsmenge
                        cUmrechnung = MengeVkUmrechnung * MengeVpUmrechnung
                        nNks = MengeVpNks
                    Case abaMengeart.Lagermenge
                        cUmrechnung = MengeLagerUmrechnung
                        nNks = MengeLagerNks
                    Case Else    ' z.B. Handelseinheiten bzw. Chargeneinheiten
                        ' Any other quantity type, such as trade or batch units, aborts the call
                        ' through the outer Catch.
                        Throw New OfficeLineException(String.Format(My.Resources.ErrorInitFailed, "Mengeneinheit", "(Mengeart)"))
                End Select

                cMenge = ArtikelMengen.Transform(cMengeBasis, cUmrechnung, False, nNks, 0)

                ' The converted quantity is stored together with its type, then the trade-unit and
                ' consumer-unit settings of the job follow.
                .SetMenge(cMenge, Mengeart)
                .SetMengeartHandelseinheit(MengeartHandelseinheit)
                .SetMengeartVerbrauchereinheit(MengeartVerbrauchereinheit,
                                               MEVerbrauchereinheit,
                                               MengeVerbrauchereinheitenJeHandelseinheit,
                                               MengeVerbrauchereinheitUmrechnung)

                ' Permanent in der Positionen speichern
                .SetUrsprungsData(.Versandeinheit,
                                  .Belegjahr,
                                  .MengeBasis,
                                  .Mengeneinheit)

                ' Add Custom Properties to the pallet position
                If Not colUserDefinedPropertiesPalPos Is Nothing Then
                    ' Only position fields that already exist are filled; unknown names are
                    ' ignored.
                    For Each field As UserDefinedField In colUserDefinedPropertiesPalPos
                        If palettePosE.UserProperties.Contains(field.Name) Then
                            palettePosE.UserProperties(field.Name).Value = field.Value
                        End If
                    Next
                End If
                ' Chargen übergeben
                If Not oChargen Is Nothing Then
                    ' Batches and serial numbers are merged into the position only when the
                    ' collections contain entries.
                    If oChargen.Count > 0 Then
                        .Chargen.Merge(oChargen)
                    End If
                End If
                ' Seriennummer übergeben
                If Not oSerienNr Is Nothing Then
                    If oSerienNr.Count > 0 Then
                        .MergeSerienNr(oSerienNr)
                    End If
                End If
            End With

            ' The position is recalculated after all quantities, batches and serials are in place,
            ' so validation sees the final values.
            palettePosE.Recalc()

            ' validate the position only
            If palettePosE.Validate(Nothing, Nothing) = False Then
                palettePosE.Errors.CopyTo(Errors)
                Return False
            End If

            If bMengeInPositionenVorhanden Then
                If cMengeBasisManuell = 0 AndAlso paletteE.Positionen.Count > 1 Then
                    paletteE.Positionen.Clear()
                End If
            End If

            ' Berechnung Palette
            ' hier werden z.B. die Ladungsträger neu auf Basis der Palettenanzahl verteilt
            paletteE.Recalc(True)

            ' Lfd. Nummer in Produktionsauftrag bestimmen
            If String.IsNullOrEmpty(sLfdNummerInFa) Or sLfdNummerInFa = "0" Then
                ' The running number within the production order is calculated only when the
                ' caller passes an empty string or "0".
                paletteE.CalcLfdNummerInFertigungsauftrag()
            End If

            ' Lfd. Nummer in Charge bestimmen
            paletteE.CalcLfdNummerInCharge()

            ' Debug.Print only runs in builds where DEBUG is defined, so this listing of carriers
            ' and layer separators has no effect in release builds.
            Debug.Print("EtikettenJob::CreatePalette:")
            If Not paletteE.Ladungstraeger Is Nothing Then
                Debug.Print("{0}:  {1} ({2}/{3})", "Palette.Ladungstraeger", paletteE.Ladungstraeger.Kennzeichen, paletteE.Ladungstraeger.AnzahlFaktor, paletteE.Ladungstraeger.Anzahl)
            End If
            If Not paletteE.Lagentrenner Is Nothing Then
                For Each lagentrennerE As Ladungstraeger In paletteE.Lagentrenner
                    Debug.Print("{0}:  {1} ({2}/{3})", "Palette.Lagentrenner", lagentrennerE.Kennzeichen, lagentrennerE.AnzahlFaktor, lagentrennerE.Anzahl)
                Next
            End If

            ' BasisTable neu schreiben, Transaktion setzen, dann Copy-Prozedur anstoßen
            _man.MainDevice.GenericConnection.BeginTransaction()

            ' Set flag
            bTransStarted = True

            ' Validate again
            PalettenManager.ExecuteAfterOL()

            ' ExecuteAfterOL runs inside the transaction; any error it records ends the call, and
            ' the Finally block rolls back.
            If PalettenManager.Errors.NumberOfErrors > 0 Then
                PalettenManager.Errors.CopyTo(Errors)
                PalettenManager.Errors.Clear()
                Return False
            End If

            ' Freigabestatus der Palette nach dem Hauptfreigabestatus des Mandanten setzen
            Dim nFreigabeStatus As abaFREIGABE_STATUS = _man.PropertyManager.GetValue(250203970)

            ' A defined mandant-level release status applies to the pallet directly. Freigegeben
            ' stamps the date and '<System>' and computes FreigabeStatus with -1, while
            ' FreigabeAusstehend sets IstFreigegeben to NULL; only Undef falls through to the
            ' per-batch logic.
            If nFreigabeStatus <> abaFREIGABE_STATUS.Undef Then
                Dim sSql1 As String = "UPDATE abaPaletten"

                Select Case nFreigabeStatus
                    Case abaFREIGABE_STATUS.Freigegeben
                        sSql1 &= " SET IstFreigegeben = -1"
                        sSql1 &= " , Freigabedatum = " & DateTimeHelper.DateToSqlServer(Now)
                        sSql1 &= " , FreigegebenVon = '<System>'"
                        sSql1 &= String.Format(", FreigabeStatus = dbo.abaGetFreigabeStatusPalette({0},{1},{2},-1)", _man.Id, SqlStrings.ToSqlString(paletteE.Versandeinheit), paletteE.Belegjahr)
                    Case abaFREIGABE_STATUS.FreigabeAusstehend
                        sSql1 &= " SET IstFreigegeben = NULL"
                        sSql1 &= String.Format(", FreigabeStatus = dbo.abaGetFreigabeStatusPalette({0},{1},{2},null)", _man.Id, SqlStrings.ToSqlString(paletteE.Versandeinheit), paletteE.Belegjahr)
                End Select

                sSql1 &= " WHERE (Mandant=" & _man.Id & ")"
                sSql1 &= "  AND (Versandeinheit=" & SqlStrings.ToSqlString(paletteE.Versandeinheit) & ")"
                sSql1 &= "  AND (Belegjahr=" & paletteE.Belegjahr & ")"

                _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql1)
            Else
                ' Freigabestatus der Palette nach dem Freigabestatus der Charge setzen (alle vorhanden Chargen checken!)
                If Not oChargen Is Nothing Then
                    ' Each batch copies its own IstFreigegeben, plus the date and the releasing
                    ' user when released, into the pallet header, so the last batch in the
                    ' collection decides IstFreigegeben. FreigabeStatus is then recomputed from
                    ' the stored value, and a locked batch locks the whole pallet with that
                    ' batch's lock reason.
                    For i As Integer = 0 To oChargen.Count - 1
                        Dim sCharge As String = DirectCast(oChargen(i), ChargenEintrag).Charge
                        Dim nFreigabeStatusChg As abaFREIGABE_STATUS = Chargen.BasicFunctions.GetChargeFreigabestatus(_man, Artikelnummer, AuspraegungId, sCharge)
                        ' Freigabestatus in Palettenkopf auf Freigabestatus der Charge setzen
                        Dim sSql1 As String = "UPDATE abaPaletten"

                        sSql1 &= " SET IstFreigegeben = ( SELECT USER_IstFreigegeben FROM ELBELORChargen WITH(ReadUncommitted) "
                        sSql1 &= " WHERE (Mandant=" & _man.Id & ")"
                        sSql1 &= "  AND (Artikel=" & SqlStrings.ToSqlString(Artikelnummer) & ")"
                        sSql1 &= "  AND (AuspraegungID=" & AuspraegungId & ")"
                        sSql1 &= "  AND (Charge=" & SqlStrings.ToSqlString(sCharge) & ")"
                        sSql1 &= " )"

                        If nFreigabeStatusChg = abaFREIGABE_STATUS.Freigegeben Then
                            sSql1 &= " , Freigabedatum = " & DateTimeHelper.DateToAdo(Now, True)
                            sSql1 &= " , FreigegebenVon = ( SELECT USER_FreigegebenVon FROM ELBELORChargen WITH(ReadUncommitted) "
                            sSql1 &= " WHERE (Mandant=" & _man.Id & ")"
                            sSql1 &= "  AND (Artikel=" & SqlStrings.ToSqlString(Artikelnummer) & ")"
                            sSql1 &= "  AND (AuspraegungID=" & AuspraegungId & ")"
                            sSql1 &= "  AND (Charge=" & SqlStrings.ToSqlString(sCharge) & ")"
                            sSql1 &= " )"
                        End If

                        sSql1 &= " WHERE (Mandant=" & _man.Id & ")"
                        sSql1 &= "  AND (Versandeinheit=" & SqlStrings.ToSqlString(paletteE.Versandeinheit) & ")"
                        sSql1 &= "  AND (Belegjahr=" & paletteE.Belegjahr & ")"

                        _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql1)

                        sSql1 = String.Format("update {0} set ", "abaPaletten")
                        sSql1 &= " FreigabeStatus = dbo.abaGetFreigabeStatusPalette(Mandant,Versandeinheit,BelegJahr,IstFreigegeben)"
                        sSql1 &= " WHERE (Mandant=" & _man.Id & ")"
                        sSql1 &= "  AND (Versandeinheit=" & SqlStrings.ToSqlString(paletteE.Versandeinheit) & ")"
                        sSql1 &= "  AND (Belegjahr=" & paletteE.Belegjahr & ")"
                        _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql1)

                        ' Palette bei Sperrung von mindestens einer Charge komplett sperren
                        If nFreigabeStatusChg = abaFREIGABE_STATUS.Gesperrt Then
                            Dim nSperrgrund As Integer = Chargen.ChargenFreigabeDataProvider.GetChargenSperrgrund(_man, Artikelnummer, AuspraegungId, sCharge)
                            Dim sSperrgrund As String = Basic.BasicFunctions.SperrgrundBezeichnung(_man, nSperrgrund)
                            Chargen.ChargenFunctions.PaletteSperrgrundAendern(_man, False, nSperrgrund, sSperrgrund, "", "", False, False, False, Errors, paletteE.Versandeinheit, paletteE.Belegjahr, "", True, 0)
                        End If

                        ' Update Maschinennummer in ELBELORChargen.User... für alle nicht gefundenen Vorgänger
                        If FaId > 0 Then
                            Dim sSql As New Text.StringBuilder

                            sSql.Append("UPDATE ELBELORChargen")
                            sSql.Append(" SET USER_FaBelID = @FaBelID")
                            If Not String.IsNullOrEmpty(Arbeitsplatz) Then
                                sSql.Append(", USER_MaschinenNr = @MaschinenNr")
                            End If

                            sSql.Append(" WHERE Mandant = @Mandant")
                            sSql.Append("  AND Charge = @Charge")
                            sSql.Append("  AND Artikel = @Artikel")
                            sSql.Append("  AND AuspraegungID = @AuspraegungID")
                            sSql.Append("  AND ISNULL(USER_FaBelID, 0) <> @FaBelID")

                            Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sSql.ToString, True)
                            cmd.AppendInParameter("Mandant", GetType(Int16), _man.Id)
                            cmd.AppendInParameter("Artikel", GetType(String), Artikelnummer)
                            cmd.AppendInParameter("AuspraegungID", GetType(Integer), AuspraegungId)
                            cmd.AppendInParameter("Charge", GetType(String), sCharge)
                            cmd.AppendInParameter("FaBelID", GetType(Integer), FaId)
                            If Not String.IsNullOrEmpty(Arbeitsplatz) Then
                                cmd.AppendInParameter("MaschinenNr", GetType(String), Arbeitsplatz)
                            End If

                            cmd.ExecuteNonQuery()
                        End If
                    Next
                Else
                    ' Without batches and without a mandant default, the pallet stays pending with
                    ' IstFreigegeben NULL.
                    Dim sSql0 As String
                    sSql0 = "UPDATE abaPaletten"
                    sSql0 &= " SET IstFreigegeben = NULL"
                    sSql0 &= String.Format(", FreigabeStatus = dbo.abaGetFreigabeStatusPalette({0},{1},{2},null)", _man.Id, SqlStrings.ToSqlString(paletteE.Versandeinheit), paletteE.Belegjahr)

                    sSql0 &= " WHERE (Mandant=" & _man.Id & ")"
                    sSql0 &= "  AND (Versandeinheit=" & SqlStrings.ToSqlString(paletteE.Versandeinheit) & ")"
                    sSql0 &= "  AND (Belegjahr=" & paletteE.Belegjahr & ")"

                    _man.MainDevice.GenericConnection.ExecuteNonQuery(sSql0)
                End If
            End If

            Dim cMengeSoll As Decimal

            ' The target-unit quantity is the position's base quantity converted with the job's
            ' target factor and decimal places; both it and the base quantity are added to the
            ' job's totals.
            cMengeSoll = ArtikelMengen.Transform(palettePosE.MengeBasis, SollmengeUmrechnung, False, SollmengeNks, 0)

            ' Gescannte Menge nur bei gültigen Palette aufsummieren
            If paletteE.IstGeloescht = False And paletteE.Aktiv = True Then
                ' Gescannte Menge aufsummieren
                Dim sSqlIst As String

                ' The job totals are increased on every successful call, including updates of an
                ' existing pallet. Str always writes a period as the decimal separator, so the SQL
                ' text does not depend on the current culture.
                sSqlIst = "UPDATE abaPalettenEtikettenJobs"

                ' Add both values together, first item might be null
                sSqlIst &= " SET Istmenge = ISNULL(Istmenge ,0) + " & Str(cMengeSoll)
                sSqlIst &= " , IstmengeBasis = ISNULL(IstmengeBasis ,0) + " & Str(palettePosE.MengeBasis)
                sSqlIst &= " WHERE (Mandant=" & _man.Id & ")"
                sSqlIst &= " AND (PalettenJob = " & JobId & ")"

                _man.MainDevice.GenericConnection.ExecuteNonQuery(sSqlIst)
            End If

            ' Depending on a mandant-wide setting for immediate scanning, or scanning and booking,
            ' pallets with a production order get their scan date set to the production date.
            Select Case _man.PropertyManager.PropertiesAllUsers.GetInt32(250203929, 0)
                Case Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN.PAL_ETIKETT_SOFORT_SCANNEN,
                     Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN.PAL_ETIKETT_SOFORT_SCANNEN_UND_BUCHEN
                    ' Flag in Vaterpalette setzen, abgescannt
                    If paletteE.ProdAuftragNummer > 0 Then
                        PalettenDataProvider.GescanntDatumSetzen(_man, paletteE.Versandeinheit, paletteE.Belegjahr, paletteE.Herstellungsdatum)
                    End If
            End Select

            If bTransStarted Then
                ' The flag is reset right after the commit, so the Finally block does not roll
                ' back committed work.
                _man.MainDevice.GenericConnection.CommitTransaction()
                bTransStarted = False
            End If

            ' Neue Palette anlegen
            RaiseEvent PaletteCreated(Me, New PaletteCreatedEventArgs(paletteE.Versandeinheit, paletteE.Belegjahr))

            Return True
        Catch ex As Exception
            ' Exceptions are logged into Errors instead of being rethrown; callers only see False
            ' and the collected errors.
            Integration.Tools.LogError(ex, Errors)
            Return False
        Finally
            ' No commit before
            If bTransStarted Then _man.MainDevice.GenericConnection.RollbackTransaction()
        End Try
    End Function

#End Region

End Class
