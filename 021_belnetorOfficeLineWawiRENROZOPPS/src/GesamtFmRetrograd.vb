' Posts retrograde total completion feedback for a Mandant's production orders, and checks
' beforehand whether pallet stock covers the material to be withdrawn. Create reads the client
' settings once, and the public ProcessGesamtFertigMeldung overloads load an order and attach a
' month-keyed dictionary of stock positions under the object value "belnetorLagerPositionen". The
' private overload reads that dictionary back, zeroes selected position quantities through
' clearFaPos, posts one total feedback per month and restores the quantities. ValidateGesamtMA
' builds the same kind of feedback without executing it and passes it through validateFaBeleg and
' getMengeRequired, so every finding lands in Errors.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic.abaPpsEnum
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.OfficeLine.Pps.Tool
Imports belnetor.Sage100.Integration.Pps

''' <summary>
''' Methods share state here: the settings read in Create, the position-to-feedback map filled by
''' clearFaPos, and the feedback IDs collected per order for marking. Every method dereferences
''' _man, so an instance needs the Mandant constructor or a Create call before any other use.
''' </summary>
Public Class GesamtFmRetrograd
    Implements IPpsGesamtFmRetrograd


    ''' <summary>
    ''' Leaves the instance unconfigured; Create must run before any processing method.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal man As Mandant)
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        Create(man)
    End Sub

    ''' <summary>
    ''' Reads the feedback handling mode, the total-feedback booking kind, the monthly split flag
    ''' and the date rule. In mode Automatisch combined with MaterialGesamtkalkulationSollEntnehmen
    ''' both settings are rewritten: the mode becomes ImmerTuerschliessen and the booking kind
    ''' KeineBuchung, so clearFaPos no longer takes its Automatisch branches.
    ''' </summary>
    Public Sub Create(ByVal man As Mandant) Implements IPpsGesamtFmRetrograd.Create

        If man Is Nothing Then Throw New ArgumentNullException("Mandant")

        _man = man

        ' The stored values are converted to Int16 and cast straight to the enums; no range check
        ' happens here.
        _behandlungRueckmeldungen = CType(ConversionHelper.ToInt16(_man.PropertyManager.GetValue(250207801)), abaPpsEnum.BehandlungRueckmeldungen)
        _behandlungRueckmeldungenGesamtFM = CType(ConversionHelper.ToInt16(_man.PropertyManager.GetValue(50862)), Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten)

        Select Case _behandlungRueckmeldungen
            Case abaPpsEnum.BehandlungRueckmeldungen.Automatisch
                If Me._behandlungRueckmeldungenGesamtFM = Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten.MaterialGesamtkalkulationSollEntnehmen Then
                    Me._behandlungRueckmeldungen = abaPpsEnum.BehandlungRueckmeldungen.ImmerTuerschliessen
                    Me._behandlungRueckmeldungenGesamtFM = Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten.KeineBuchung
                End If

            ' ImmerTuerschliessen and any other mode are kept as read.
            Case abaPpsEnum.BehandlungRueckmeldungen.ImmerTuerschliessen
        End Select
        _splitFertigungsmengenProMonat = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250207809))
        _datumFuerRueckmeldung = CType(ConversionHelper.ToInt16(_man.PropertyManager.GetValue(250207811)), abaPpsEnum.DatumFuerRueckmeldung)
        ' A missing setting (NichtVorhanden) falls back to the current date, so getGesamtFmDatum
        ' then returns DateTime.Now.
        If _datumFuerRueckmeldung = abaPpsEnum.DatumFuerRueckmeldung.NichtVorhanden Then _datumFuerRueckmeldung = abaPpsEnum.DatumFuerRueckmeldung.AktuellesDatum
    End Sub

    Private _man As Mandant
    Private _behandlungRueckmeldungen As abaPpsEnum.BehandlungRueckmeldungen
    Private _behandlungRueckmeldungenGesamtFM As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten
    ''' <summary>
    ''' Maps a material position handle to the type 2 feedback ID found for it in the forward pass
    ''' of clearFaPos; the reverse pass reads it back.
    ''' </summary>
    Private _rueckmeldungen As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Feedback IDs (key and value are equal) collected by splitFertigungsauftrag and marked by
    ''' markRueckmeldungen after posting; cleared at the start of each order.
    ''' </summary>
    Private _rueckmeldungenToMark As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Set when clearFaPos finds an existing work-centre feedback; from then on each total feedback
    ''' gets automatic work-centre booking switched off. Once set it stays set for the life of the
    ''' instance.
    ''' </summary>
    Private _updateManPropGesamtRMAP As Boolean = False
    Private _splitFertigungsmengenProMonat As Boolean = False
    Private _datumFuerRueckmeldung As abaPpsEnum.DatumFuerRueckmeldung
    ''' <summary>
    ''' Created per order in splitFertigungsauftrag; refreshBasismenge depends on it, so that method
    ''' must have run first.
    ''' </summary>
    Private _artikelhelper As ArtikelHelperOL

    'Fehler
    Private _errors As ApplicationStateInfo
    ''' <summary>
    ''' Created lazily so callers and all internal methods append to the same instance.
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo Implements belnetor.OfficeLine.Integration.IPpsGesamtFmRetrograd.Errors
        Get
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' Returns the quantity of a material position still to withdraw for the total feedback,
    ''' rounded to the position's decimal places; positions that are not MA give 0. The booking kind
    ''' of rmGes chooses the formula only when automatic material booking is on and
    ''' MaterialEntnahmeArt is not -1; otherwise the result stays 0 unless the position is a one-off
    ''' quantity.
    ''' </summary>
    Private Function getMengeRequired(ByVal fa As Beleg, ByVal rmGes As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung, ByVal belegPosition As BelegPosition) As Decimal
        Dim l_ret As Decimal
        Dim l_Result As Decimal = 0
        If belegPosition.RessourceTyp <> "MA" Then Return 0
        If rmGes.AutomatischBuchenMaterial And CInt(rmGes.MaterialEntnahmeArt) <> -1 Then
            Select Case rmGes.MaterialZeitBuchungsArt
                Case Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten.MaterialFertigmengeEntnehmen
                    ' The full Fertigungsmenge is required only while nothing has been withdrawn;
                    ' once IstMenge is positive the result is 0.
                    If belegPosition.IstMenge <= 0 Then
                        l_Result = belegPosition.Fertigungsmenge
                    End If

                Case Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten.MaterialRMSollEntnehmen
                    ' Target usage for everything reported so far (this feedback plus the order's
                    ' earlier IstMenge), minus what the position already withdrew beyond the
                    ' target for the quantity still open after this feedback.
                    l_Result = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.Sollmenge(belegPosition.Menge, rmGes.IstMenge + fa.IstMenge, belegPosition.Umrechnungsfaktor, Renlarex.OfficeLine.Pps.Tool.BasicFunctions.CBool2(belegPosition.IstEinmalmenge))
                    l_Result = l_Result - (belegPosition.IstMenge - Renlarex.OfficeLine.Pps.Tool.BasicFunctions.Sollmenge(belegPosition.Menge,
                                                              ((fa.Fertigungsmenge - fa.IstMenge) - rmGes.IstMenge),
                                                              belegPosition.Umrechnungsfaktor,
                                                              Renlarex.OfficeLine.Pps.Tool.BasicFunctions.CBool2(belegPosition.IstEinmalmenge)))
                    ' More already withdrawn than needed gives a negative difference, which is
                    ' clamped to 0.
                    If l_Result < 0 Then l_Result = 0
                Case Else
                    ' Proportional share: Sollmenge 100, feedback IstMenge 30, order
                    ' Fertigungsmenge 120 gives 100 * 30 / 120 = 25. A Fertigungsmenge of 0 makes
                    ' this decimal division throw DivideByZeroException.
                    l_Result = belegPosition.Sollmenge * rmGes.IstMenge / fa.Fertigungsmenge
            End Select
        End If
        ' One-off quantities override any formula: the full Menge once, then 0 as soon as anything
        ' has been withdrawn.
        If Renlarex.OfficeLine.Pps.Tool.BasicFunctions.CBool2(belegPosition.IstEinmalmenge) Then
            If belegPosition.IstMenge > 0 Then
                l_Result = 0
            Else : l_Result = belegPosition.Menge
            End If
        End If
        ' Rounds with RoundFix to the position's MengeNks decimal places.
        l_ret = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RoundFix(l_Result, belegPosition.MengeNks, 1S)

        Return l_ret
    End Function

    ''' <summary>
    ''' Compares the required quantity of each retrograde pallet material position with pallet stock
    ''' and reports shortfalls in Errors. With MitUnterbaugruppenFertigmelden it first recurses into
    ''' every sub-order, building a feedback from the sub-order's own IstMenge and place, so the
    ''' tree is checked depth first.
    ''' </summary>
    Private Sub validateFaBeleg(ByVal fa As Beleg, ByVal rmGes As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung)
        Dim artikelhelper As ArtikelHelperOL
        If rmGes.MitUnterbaugruppenFertigmelden Then
            For Each faBel As Beleg In fa.Belege
                ' A local helper per sub-order, separate from the _artikelhelper field.
                artikelhelper = New ArtikelHelperOL(_man, faBel.Artikelnummer, faBel.AuspraegungsHandle, Errors)
                Dim lagerpos As LagerPositionWithArtikel = New LagerPositionWithArtikel()
                lagerpos.PlatzHandle = faBel.PlatzHandle
                lagerpos.Menge = faBel.IstMenge
                lagerpos.MengeBasis = artikelhelper.GetMengeBasis(lagerpos.Menge, ArtikelMengenart.Basis)
                ' The parent's sub-assembly flag is passed on, so recursion reaches every level of
                ' sub-orders.
                Dim rmGesUnterbaugruppen As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung = PPSIntegration.PPSGesamtfertigmeldung(_man, faBel.BelegHandle, lagerpos, Errors, rmGes.MitUnterbaugruppenFertigmelden, 0)
                validateFaBeleg(faBel, rmGesUnterbaugruppen)
            Next
        End If

        For Each faPos As BelegPosition In fa.Positionen
            ' Only MA positions that are pallet articles and carry USER_RetrogradBuchen in the
            ' article table are checked.
            If faPos.RessourceTyp <> "MA" Then Continue For
            If Not belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.IstPalettenArtikel(_man, faPos.RessourceNummer) Then Continue For
            Dim l_where As String

            l_where = String.Format("Mandant = {0} AND Artikelnummer = {1}", _man.Id.ToString(), SqlStrings.ToSqlString(faPos.RessourceNummer))
            If Not ConversionHelper.ToBoolean(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_RetrogradBuchen", "ELBELORArtikel WITH (ReadUnCommitted)", l_where)) Then Continue For

            ' Positions with a material origin for withdrawals may draw from their own place or
            ' from any non-empty place recorded for the position; all others only from the
            ' position's place.
            Dim istBelegPosReserviert As Boolean = BasicFunctions.faBelPosHatMaterialHerkunftFuerEntnahmen(_man, faPos)
            Dim faPosMengeZuEntnehmen As Decimal = getMengeRequired(fa, rmGes, faPos)

            ' Nothing to withdraw means nothing to check.
            If faPosMengeZuEntnehmen = 0 Then Continue For
            Dim l_sb As New StringBuilder()

            ' Sums the base quantity of in-stock pallets (IstInBestand = -1) holding this article
            ' on the eligible places.
            l_sb.Append(" select sum(mengeBasis) mengeBasisBestand from abaPalettenPos pp with (readuncommitted)")
            l_sb.Append(" inner join abaPaletten p with (readuncommitted)")
            l_sb.Append(" " & vbTab & "on p.Mandant = pp.Mandant")
            l_sb.Append(" " & vbTab & "and p.Versandeinheit = pp.Versandeinheit")
            l_sb.Append(" " & vbTab & "and p.Belegjahr = pp.Belegjahr")
            l_sb.AppendFormat(" where p.Mandant = {0} and p.IstInBestand = -1 ", _man.Id)
            l_sb.AppendFormat(" and pp.Artikelnummer = {0} ", SqlStrings.ToSqlString(faPos.RessourceNummer))
            If istBelegPosReserviert Then
                l_sb.AppendFormat(" AND ((p.LagerplatzID = {0} )", faPos.PlatzHandle)
                l_sb.AppendFormat(" OR (p.LagerplatzID IN (SELECT PlatzID FROM abaPpsFaBelegePositionenLager WITH(ReadUncommitted)")
                l_sb.AppendFormat(" WHERE Mandant = {0} AND BelID = {1} AND BelPosID = {2} AND LagerplatzLeer = 0))", _man.Id.ToString(), faPos.BelegHandle, faPos.BelegPositionsHandle)
                l_sb.AppendFormat(")")
            Else
                l_sb.AppendFormat(" and p.LagerplatzID = {0}", faPos.PlatzHandle)
            End If
            Using l_reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(l_sb.ToString)
                If l_reader.Read Then
                    'Menge check
                    If faPos.UmrechnungsfaktorLME = 0 Then faPos.UmrechnungsfaktorLME = 1
                    ' The requirement is in position units and the stock in base units, so it is
                    ' multiplied by UmrechnungsfaktorLME (0 is replaced by 1 above); the message
                    ' divides the stock back. Example: 10 units at factor 12 need 120, and a stock
                    ' of 96 is reported as 8.
                    If faPosMengeZuEntnehmen * faPos.UmrechnungsfaktorLME > ConversionHelper.ToDecimal(l_reader("mengeBasisBestand")) Then
                        ' Setting value 2 makes the shortfall an error; any other non-zero value
                        ' only warns, and 0 already stopped ValidateGesamtMA.
                        If _man.PropertyManager.PropertiesAllUsers.GetInt16(250207803) = 2 Then
                            Errors.AppendError(25020, String.Format("FaBeleg: {0} Ressourcenummer: {1} Wird Gebraucht: {2} Palettenbestand: {3}", fa.BelegHandle, faPos.RessourceNummer, faPosMengeZuEntnehmen, ConversionHelper.ToDecimal(l_reader("mengeBasisBestand")) / faPos.UmrechnungsfaktorLME))
                        Else
                            Errors.AppendWarning(25020, String.Format("FaBeleg: {0} Ressourcenummer: {1} Wird Gebraucht: {2} Palettenbestand: {3}", fa.BelegHandle, faPos.RessourceNummer, faPosMengeZuEntnehmen, ConversionHelper.ToDecimal(l_reader("mengeBasisBestand")) / faPos.UmrechnungsfaktorLME))
                        End If
                    End If
                End If
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Runs the pallet stock check for one order. The feedback is built from the order's IstMenge
    ''' and place as a posting would build it, but it is not executed here; results arrive only in
    ''' Errors.
    ''' </summary>
    Public Sub ValidateGesamtMA(faBelId As Integer, mitUnterbaugruppen As Boolean)

        ' Setting value 0 switches the check off.
        If _man.PropertyManager.PropertiesAllUsers.GetInt16(250207803) = 0 Then Return

        Dim fa As Beleg = New Beleg(_man)
        Try

            ' A failed load becomes an exception carrying the load errors; the Catch below logs it
            ' into Errors.
            If Not fa.Load(faBelId) Then Throw New OfficeLineException(25020, fa.Errors.GetDescriptionSummary())

            Dim artikelhelper As ArtikelHelperOL

            'faBel laden
            artikelhelper = New ArtikelHelperOL(_man, fa.Artikelnummer, fa.AuspraegungsHandle, Errors)

            'faBel Lagerpos anlegen
            Dim lagerpos As LagerPositionWithArtikel = New LagerPositionWithArtikel()
            lagerpos.PlatzHandle = fa.PlatzHandle
            lagerpos.Menge = fa.IstMenge
            lagerpos.MengeBasis = artikelhelper.GetMengeBasis(lagerpos.Menge, ArtikelMengenart.Basis)

            'Gesamrückmeldung für faBel laden
            Dim rmGes As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung = PPSIntegration.PPSGesamtfertigmeldung(_man, fa.BelegHandle, lagerpos, Errors, mitUnterbaugruppen, 0)
            ' Without a feedback object there is nothing to validate.
            If rmGes Is Nothing Then Return

            validateFaBeleg(fa, rmGes)

        Catch ex As Exception
            ' Every failure ends up as an entry in Errors instead of propagating.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try
    End Sub
    ''' <summary>
    ''' Processes the range order by order in the sequence sortFertigungsauftraege returns, without
    ''' sub-assemblies and ending each order. Each per-order call catches and logs its own
    ''' exceptions, so one failing order does not stop the loop; sortFertigungsauftraege runs
    ''' outside the Try, and its exceptions reach the caller.
    ''' </summary>
    Public Sub ProcessGesamtFertigMeldung(ByVal faBelIdFrom As Integer, ByVal faBelIdTo As Integer)

        'sortiert alle Fertigungsaufträge nach Fertigstellungsdatum.
        Dim fas As List(Of Integer) = sortFertigungsauftraege(faBelIdFrom, faBelIdTo)
        Try
            For Each faBelID As Integer In fas
                ProcessGesamtFertigMeldung(faBelID, False, True)
            Next
        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try

    End Sub

    ''' <summary> Gesamtrückmelden für einen Fertigungsauftrag anlegen
    ''' 
    ''' </summary>
    ''' <param name="faBelID"></param>
    ''' <param name="mitUnterbaugruppen"></param>
    ''' <param name="faBeenden"></param>
    ''' <remarks></remarks>
    Public Sub ProcessGesamtFertigMeldung(ByVal faBelID As Integer, ByVal mitUnterbaugruppen As Boolean, ByVal faBeenden As Boolean) Implements belnetor.OfficeLine.Integration.IPpsGesamtFmRetrograd.ProcessGesamtFertigMeldung

        'Eine neuen Fertigungsauftrag laden
        Try
            ' Loads the order and attaches the monthly stock positions that the private overload
            ' reads back.
            Dim fa As Beleg = splitFertigungsauftrag(faBelID)

            ProcessGesamtFertigMeldung(fa, mitUnterbaugruppen, faBeenden)

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try


    End Sub

    ''' <summary>
    ''' Variant with a caller-supplied stock position instead of the computed split. The marking
    ''' list is cleared and not refilled, so no feedback record is marked afterwards.
    ''' </summary>
    Public Sub ProcessGesamtFertigMeldung(ByVal faBelID As Integer, ByVal lagerPos As LagerPositionWithArtikel, ByVal mitUnterbaugruppen As Boolean, ByVal faBeenden As Boolean)
        Try
            Dim fa As New Beleg(_man)
            If Not fa.Load(faBelID) Then Throw New OfficeLineException(25020, fa.Errors.GetDescriptionSummary())

            _rueckmeldungenToMark.Clear()
            Dim lagerPositionen As New Dictionary(Of Integer, LagerPositionWithArtikel)
            ' The key is also passed to getGesamtFmDatum as the month. Here it is the current month.
            lagerPositionen.Add(DateTime.Now.Month, lagerPos)
            fa.GarritixProperties.ObjectValues("belnetorLagerPositionen") = lagerPositionen

            ProcessGesamtFertigMeldung(fa, mitUnterbaugruppen, faBeenden)

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Core posting for one loaded order. If clearFaPos zeroes any positions, a transaction is
    ''' opened and the order is recalculated, saved and reloaded; then one feedback per positive
    ''' monthly position is built and executed, quantities are restored, feedback is marked, the
    ''' order is optionally ended, and the transaction is committed. An early Return or an exception
    ''' leaves transStarted set, so Finally rolls back. When nothing was zeroed no transaction is
    ''' opened, and each posting stands alone.
    ''' </summary>
    Private Sub ProcessGesamtFertigMeldung(ByVal faBeleg As Beleg, ByVal mitUnterbaugruppen As Boolean, ByVal faBeenden As Boolean)
        Dim transStarted As Boolean = False

        Try

            'Bei abgeschlossenen FAs, brechen wir sofort aus
            If faBeleg.IstBeendet Then Exit Sub
            ' Without the attached value the dictionary stays empty, so no feedback is posted,
            ' although positions may still be zeroed and restored.
            Dim lagerPositionen As New Dictionary(Of Integer, LagerPositionWithArtikel)
            If faBeleg.GarritixProperties.ExistParameter("belnetorLagerPositionen") Then
                lagerPositionen = CType(faBeleg.GarritixProperties.ObjectValues("belnetorLagerPositionen"), Dictionary(Of Integer, LagerPositionWithArtikel))
            End If


            Dim faPosChanged As Boolean = clearFaPos(faBeleg, False)

            If faPosChanged Then
                transStarted = True
                ' The transaction opens only after clearFaPos changed the in-memory order, and it
                ' covers the zeroed save, all postings and the restore.
                _man.MainDevice.GenericConnection.BeginTransaction()
                faBeleg.Recalc()

                If Not faBeleg.Save() Then
                    faBeleg.Errors.CopyTo(Errors)
                    Return
                End If
                ' Reloads so the postings see the recalculated, saved state.
                faBeleg.Load(faBeleg.BelegHandle)

            End If

            'Gesamt Rückmeldungen für jeden Monat anlegen
            For Each key As Integer In lagerPositionen.Keys
                Dim lagerPosition As LagerPositionWithArtikel = lagerPositionen(key)

                ' Months with nothing to report are skipped; without the monthly split,
                ' getNewLagerPos can yield zero or negative quantities after its deductions.
                If lagerPosition.Menge <= 0 Then Continue For

                'RueckmeldungengesamtBearbeiten
                Dim rmGesamt As Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung = PPSIntegration.PPSGesamtfertigmeldung(_man, faBeleg.BelegHandle, lagerPosition, Errors, mitUnterbaugruppen, 0)

                ' A missing feedback object ends the whole order; if a transaction is open,
                ' Finally rolls back the saved zeroing.
                If rmGesamt Is Nothing Then
                    Return
                End If

                rmGesamt.Mitarbeiternummer = _man.MainDevice.UserName
                rmGesamt.MaterialZeitBuchungsArt = _behandlungRueckmeldungenGesamtFM
                rmGesamt.DatumGesamtfertigmeldung = getGesamtFmDatum(faBeleg, key)

                ' Automatic work-centre booking stays on only while no existing work-centre
                ' feedback has been found by clearFaPos.
                If rmGesamt.AutomatischBuchenArbeitsplatz Then rmGesamt.AutomatischBuchenArbeitsplatz = Not Me._updateManPropGesamtRMAP
                ' A positive setting overrides the material receipt kind; 0 or less keeps what
                ' PPSGesamtfertigmeldung set.
                Dim maType As Int16 = _man.PropertyManager.PropertiesAllUsers.GetInt16(250207806)
                If maType > 0 Then
                    rmGesamt.MaterialZugangArt = CType(maType, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.MaterialZugangArten)
                End If
                ' Feedback errors are copied even after a successful posting; a failed posting
                ' skips only this month and does not stop the commit.
                Dim gebucht As Boolean = rmGesamt.Execute(False)
                If rmGesamt.Errors.Count > 0 Then rmGesamt.Errors.CopyTo(Errors)
                If Not gebucht Then Continue For

                SqlPps.UpdateFaIstMengeGesamtFM(_man, faBeleg.BelegHandle, lagerPosition.Menge)
            Next

            If faPosChanged Then
                ' Reloads first so the restore works on the state after posting; the reverse pass
                ' writes the saved quantities back.
                faBeleg.Load(faBeleg.BelegHandle)
                clearFaPos(faBeleg, True)
                ' A failed save only records errors; the transaction is still committed below.
                If Not faBeleg.Save() Then faBeleg.Errors.CopyTo(Errors)
            End If

            ' When a transaction is open the marks are part of it, so a rollback undoes them too.
            markRueckmeldungen()

            If faBeenden Then
                ' A failure to end the order is recorded but does not prevent the commit.
                If Not faBeleg.BelegBeenden(faBeleg.BelegHandle, _man) Then
                    faBeleg.Errors.CopyTo(Errors)
                End If
            End If


            ' Resetting the flag keeps Finally from rolling back committed work.
            If transStarted Then
                _man.MainDevice.GenericConnection.CommitTransaction()
                transStarted = False
            End If

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        Finally
            If transStarted Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                transStarted = False
            End If

        End Try
    End Sub
    ''' <summary>
    ''' The forward pass saves Sollmenge, Fertigungsmenge and Menge in user-defined properties and
    ''' sets them to 0. The reverse pass restores each field only when its saved value is positive,
    ''' so a saved 0 leaves the current value unchanged; for example, Menge 8 is saved and zeroed,
    ''' then comes back as 8.
    ''' </summary>
    Private Sub clearFaPos(faBelegPosition As BelegPosition, reverse As Boolean)
        If Not reverse Then
            faBelegPosition.UserDefinedProperty("USER_RetrogradSollMengeAlt") = faBelegPosition.Sollmenge
            faBelegPosition.Sollmenge = 0
            faBelegPosition.UserDefinedProperty("USER_RetrogradFertMengeAlt") = faBelegPosition.Fertigungsmenge
            faBelegPosition.Fertigungsmenge = 0
            faBelegPosition.UserDefinedProperty("USER_RetrogradMengeAlt") = faBelegPosition.Menge
            faBelegPosition.Menge = 0
        Else
            If ConversionHelper.ToDecimal(faBelegPosition.UserDefinedProperty("USER_RetrogradSollMengeAlt")) > 0 Then faBelegPosition.Sollmenge = ConversionHelper.ToDecimal(faBelegPosition.UserDefinedProperty("USER_RetrogradSollMengeAlt"))
            If ConversionHelper.ToDecimal(faBelegPosition.UserDefinedProperty("USER_RetrogradFertMengeAlt")) > 0 Then faBelegPosition.Fertigungsmenge = ConversionHelper.ToDecimal(faBelegPosition.UserDefinedProperty("USER_RetrogradFertMengeAlt"))
            If ConversionHelper.ToDecimal(faBelegPosition.UserDefinedProperty("USER_RetrogradMengeAlt")) > 0 Then faBelegPosition.Menge = ConversionHelper.ToDecimal(faBelegPosition.UserDefinedProperty("USER_RetrogradMengeAlt"))
        End If
    End Sub
    ''' <summary>
    ''' Decides per position whether to zero (forward) or restore (reverse) it, and returns whether
    ''' any position was touched. Unflagged material positions are always processed. Flagged ones
    ''' are processed in the forward pass only in mode Automatisch when a type 2 feedback exists for
    ''' the article, and in the reverse pass always. Work-step positions are never zeroed.
    ''' </summary>
    Private Function clearFaPos(ByVal faBeleg As Beleg, ByVal reverse As Boolean) As Boolean
        ' This mode disables zeroing entirely, so nothing changes and no transaction is opened.
        If _behandlungRueckmeldungen = abaPpsEnum.BehandlungRueckmeldungen.ImmerKeineMengenrueckmelden Then Return False
        Dim changed As Boolean = False
        ' The order's site is needed for the StandortFaGruppe lookup.
        Dim standort As String = ConversionHelper.ToString(faBeleg.UserDefinedField("USER_Standort"))
        Dim l_where As New StringBuilder
        l_where.AppendFormat("Mandant = {0} AND Gruppe = {1} AND Typ = {2}", _man.Id.ToString(), SqlStrings.ToSqlString(standort), 1250209601)

        Dim l_retrogradBuchenModus As RetrogradBuchenModus = belnetor.Sage100.Integration.Pps.GesamtFmRetrograd.GetBuchenModus(_man, faBeleg)

        For Each faBelegPosition As BelegPosition In faBeleg.Positionen
            ' Positions of Materialteileart IT are never zeroed or restored.
            If faBelegPosition.Materialteileart = "IT" Then Continue For
            Dim rmId As Integer = 0
            Select Case faBelegPosition.RessourceTyp
                Case "MA"
                    Dim istFaBelPosRMLoeschen As Boolean = False

                    Select Case l_retrogradBuchenModus
                        Case RetrogradBuchenModus.Artikelstamm
                            l_where = New StringBuilder
                            l_where.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", _man.Id.ToString(), SqlStrings.ToSqlString(faBelegPosition.RessourceNummer))
                            ' Article mode: the USER_RetrogradBuchen flag of the article record
                            ' decides.
                            istFaBelPosRMLoeschen = ConversionHelper.ToBoolean(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_RetrogradBuchen", "ELBELORArtikel WITH (ReadUnCommitted)", l_where.ToString()))

                        Case RetrogradBuchenModus.StandortFaGruppe
                            l_where = New StringBuilder
                            l_where.AppendFormat("Mandant = {0} AND Artikelnummer = {1} AND AuspraegungID = {2} AND Standort = {3}", _man.Id.ToString(), SqlStrings.ToSqlString(faBelegPosition.RessourceNummer), faBelegPosition.AuspraegungsHandle, SqlStrings.ToSqlString(standort))
                            ' Site mode: the flag comes from the site article entry that matches
                            ' article, characteristic and the order's site.
                            istFaBelPosRMLoeschen = ConversionHelper.ToBoolean(_man.MainDevice.GenericConnection.Lookup.GetValue("IstRetrogradBuchen", "abaStandorteArtikel WITH (ReadUnCommitted)", l_where.ToString()))

                        Case RetrogradBuchenModus.ImmerGesamtFM
                            ' Every material position counts as flagged.
                            istFaBelPosRMLoeschen = True
                    End Select


                    If istFaBelPosRMLoeschen Then
                        If reverse Then
                            Try
                                ' Reads back the ID stored in the forward pass; a missing entry
                                ' leaves rmId at 0.
                                rmId = _rueckmeldungen(faBelegPosition.BelegPositionsHandle)
                            Catch ex As Exception
                            End Try
                        Else
                            'Bei Automatisch muesen die Ruechmeldungen aufheben
                            If _behandlungRueckmeldungen <> abaPpsEnum.BehandlungRueckmeldungen.Automatisch Then Continue For
                            l_where = New StringBuilder
                            l_where.AppendFormat("Mandant = {0}", _man.Id)
                            l_where.AppendFormat(" AND BelId = {0}", faBeleg.BelegHandle)
                            l_where.AppendFormat(" AND Artikelnummer = {0}", SqlStrings.ToSqlString(faBelegPosition.RessourceNummer))
                            l_where.AppendFormat(" AND Typ = {0}", CType(2, Short))
                            ' Looks up a type 2 feedback of this order for the article; only
                            ' positions with such a record are zeroed, and its ID is kept for the
                            ' reverse pass.
                            rmId = _man.MainDevice.Lookup.GetInt32("RueckmeldungID", "ELBELORPpsRueckmeldungen WITH (ReadUnCommitted)", l_where.ToString())
                            If rmId > 0 Then
                                _rueckmeldungen.Add(faBelegPosition.BelegPositionsHandle, rmId)
                            Else
                                Continue For
                            End If
                        End If
                    End If
                Case "AG"
                    ' Work steps are examined only in mode Automatisch.
                    If _behandlungRueckmeldungen <> abaPpsEnum.BehandlungRueckmeldungen.Automatisch Then Continue For
                    Dim l_whereAP As New StringBuilder
                    l_whereAP.AppendFormat("Mandant = {0}", _man.Id)
                    l_whereAP.AppendFormat(" AND BelId = {0}", faBeleg.BelegHandle)
                    l_whereAP.AppendFormat(" AND Typ = {0}", CType(1, Short))

                    Dim l_whereAP2 As New StringBuilder
                    ' Builds " AND ((Arbeitsplatznummer = 'A') OR (Arbeitsplatznummer = 'B'))":
                    ' the first work step opens the group, later ones add OR terms, and the
                    ' closing parenthesis is appended below. Without work steps the condition is
                    ' omitted, so any type 1 feedback of the order matches.
                    For Each agPos As ArbeitsgangPosition In faBelegPosition.ArbeitsgangPositionen
                        If l_whereAP2.Length > 0 Then
                            l_whereAP2.AppendFormat(" OR (Arbeitsplatznummer = {0})", SqlStrings.ToSqlString(agPos.RessourceNummerAG))
                        Else
                            l_whereAP2.AppendFormat(" AND ((Arbeitsplatznummer = {0})", SqlStrings.ToSqlString(agPos.RessourceNummerAG))
                        End If
                    Next
                    If l_whereAP2.Length > 0 Then
                        l_whereAP.AppendFormat("{0})", l_whereAP2.ToString())
                    End If

                    rmId = _man.MainDevice.Lookup.GetInt32("RueckmeldungID", "ELBELORPpsRueckmeldungen WITH (ReadUnCommitted)", l_whereAP.ToString())
                    ' Work-step positions never count as changed; a found feedback only switches
                    ' off automatic work-centre booking for later feedback.
                    If rmId > 0 Then _updateManPropGesamtRMAP = True
                    Continue For
                Case Else
                    ' Other resource types are left unchanged.
                    Continue For
            End Select
            changed = True
            clearFaPos(faBelegPosition, reverse)
        Next

        Return changed
    End Function

    ''' <summary>
    ''' Returns the distinct order IDs of the range in the order the SqlPps query delivers. A
    ''' single-ID range returns that ID without a query, and a reversed range is swapped first, so
    ''' 50 to 40 becomes 40 to 50.
    ''' </summary>
    Private Function sortFertigungsauftraege(ByVal faBelIdFrom As Integer, ByVal faBelIdTo As Integer) As List(Of Integer)
        Dim retval As New List(Of Integer)
        If faBelIdFrom = faBelIdTo Then
            retval.Add(faBelIdFrom)
            Return retval
        End If

        If faBelIdFrom > faBelIdTo Then
            Dim whatsignisthat As Integer = faBelIdFrom
            faBelIdFrom = faBelIdTo
            faBelIdTo = whatsignisthat
        End If

        Try

            'Jetzt gruppieren, und nach Produktionsmenge Fertigstellen

            Using rdr As IGenericReader = SqlPps.FertigungsauftraegeSortedByFmSelect(_man, faBelIdFrom, faBelIdTo).ExecuteReader()
                While rdr.Read
                    ' An order can occur in several rows; only its first occurrence is kept, which
                    ' preserves the query's order.
                    If retval.Contains(rdr.GetInt32("BelID")) Then Continue While
                    retval.Add(rdr.GetInt32("BelID"))
                End While
            End Using
        Catch e As Exception

            Throw e
        End Try


        Return retval
    End Function
    ''' <summary> Lädt den Fertigungsauftrag und teilt die gesamt rückzumeldende Menge nach Monaten auf
    ''' 
    ''' </summary>
    ''' <param name="faBelID"></param>
    ''' <remarks></remarks>
    Private Function splitFertigungsauftrag(ByVal faBelID As Integer) As Beleg
        ' Builds the monthly stock positions. With the monthly split, each row adds its Menge to
        ' its month's position, and its feedback ID is collected for marking. Without the split,
        ' one current-month position carries the order's IstMenge less the deductions in
        ' getNewLagerPos.
        Dim fa As New Beleg(_man)
        fa.Initialize()
        _rueckmeldungenToMark.Clear()

        If Not fa.Load(faBelID) Then Throw New OfficeLineException(25020, fa.Errors.GetDescriptionSummary())
        ' Must be set before getNewLagerPos and refreshBasismenge, which convert through this
        ' helper.
        _artikelhelper = New ArtikelHelperOL(_man, fa.Artikelnummer, fa.AuspraegungsHandle, Errors)

        Dim lagerPos As New Dictionary(Of Integer, LagerPositionWithArtikel)

        If _splitFertigungsmengenProMonat Then
            Try
                Using reader As IGenericReader = SqlPps.GesamtFmMonatMengeProMonat(_man, faBelID).ExecuteReader
                    While reader.Read
                        Dim x As LagerPositionWithArtikel

                        If lagerPos.ContainsKey(reader.GetInt32("Monat")) Then
                            x = lagerPos(reader.GetInt32("Monat"))
                        Else
                            ' Starts at 0 because the split applies no deductions, so quantities
                            ' come only from rows; rows (month 3, 5), (3, 2) and (4, 7) give 7 for
                            ' month 3 and 7 for month 4.
                            x = getNewLagerPos(fa, 0)
                            lagerPos.Add(reader.GetInt32("Monat"), x)
                        End If

                        x.Menge += reader.GetDecimal("Menge")
                        ' Recomputes the base quantity after each addition so that it matches the
                        ' running Menge.
                        refreshBasismenge(x)
                        ' Feedback IDs are collected for markRueckmeldungen. The list is cleared
                        ' for each order, so it holds only the IDs of the current order.
                        If Not _rueckmeldungenToMark.ContainsKey(reader.GetInt32("RueckmeldungID")) Then _rueckmeldungenToMark.Add(reader.GetInt32("RueckmeldungID"), reader.GetInt32("RueckmeldungID"))
                    End While
                End Using
            Catch ex As Exception
                Throw
            End Try
        Else

            Dim x As LagerPositionWithArtikel = getNewLagerPos(fa, fa.IstMenge)

            lagerPos.Add(DateTime.Now.Month, x)
        End If


        ' Stored under the key that the private ProcessGesamtFertigMeldung reads back.
        fa.GarritixProperties.ObjectValues("belnetorLagerPositionen") = lagerPos

        Return fa
    End Function

    ''' <summary>
    ''' Without the split, subtracts the adjustment quantity and USER_IstMengeGesamtFM from menge.
    ''' For example, 100 - 10 - 60 = 30; the result can be 0 or negative, and the posting loop skips
    ''' such months.
    ''' </summary>
    Private Function getNewLagerPos(ByVal fa As Beleg, ByVal menge As Decimal) As LagerPositionWithArtikel
        Dim rval As New LagerPositionWithArtikel
        rval.PlatzHandle = fa.PlatzHandle
        rval.Menge = menge
        If Not _splitFertigungsmengenProMonat Then
            rval.Menge = rval.Menge - SqlPps.GetMengeNachstellung(_man, fa.BelegHandle) - ConversionHelper.ToDecimal(fa.UserDefinedFields("USER_IstMengeGesamtFM").Value)
        End If
        refreshBasismenge(rval)
        Return rval
    End Function

    ''' <summary>
    ''' AktuellesDatum returns now. Other rules use the latest start time of this order's feedback
    ''' in the given month, restricted to type 6 for DatumLetzteMaterialrueckmeldung and type 2 for
    ''' DatumLetzteArbeitszeitrueckmeldung; without a match it also returns now.
    ''' </summary>
    Private Function getGesamtFmDatum(ByVal fa As Beleg, ByVal monat As Integer) As DateTime

        Select Case _datumFuerRueckmeldung
            Case abaPpsEnum.DatumFuerRueckmeldung.AktuellesDatum
                Return DateTime.Now
        End Select

        Dim sb As New System.Text.StringBuilder

        sb.Append("SELECT TOP 1 ELBELORPpsRueckmeldungen.DatumZeitStart FROM ELBELORPpsRueckmeldungen WITH (ReadUncommitted) left join abaPpsRueckmeldungenUserFields with (readuncommitted)")
        sb.Append(" on ELBELORPpsRueckmeldungen.Mandant = abaPpsRueckmeldungenUserFields.Mandant")
        sb.Append(" And ELBELORPpsRueckmeldungen.Rueckmeldungid = abaPpsRueckmeldungenUserFields.RueckmeldungID")
        sb.Append(" and ELBELORPpsRueckmeldungen.BatchID = abaPpsRueckmeldungenUserFields.BatchID")
        sb.AppendFormat(" WHERE ELBELORPpsRueckmeldungen. Mandant = {0} AND BelId = {1}", _man.Id, fa.BelegHandle)
        sb.AppendFormat("  AND MONTH(ELBELORPpsRueckmeldungen.DatumZeitStart) = {0}", monat)
        ' Records flagged USER_IstVerwendetInGesamtFM are ignored; a missing user-field row counts
        ' as not used.
        sb.Append("  AND ISNULL(abaPpsRueckmeldungenUserFields.USER_IstVerwendetInGesamtFM, 0) = 0")
        If _datumFuerRueckmeldung = abaPpsEnum.DatumFuerRueckmeldung.DatumLetzteMaterialrueckmeldung Then
            sb.AppendFormat(" AND ELBELORPpsRueckmeldungen.Typ = {0}", 6)
        ElseIf _datumFuerRueckmeldung = abaPpsEnum.DatumFuerRueckmeldung.DatumLetzteArbeitszeitrueckmeldung Then
            sb.AppendFormat(" AND ELBELORPpsRueckmeldungen.Typ = {0}", 2)
        End If
        sb.Append(" ORDER BY ELBELORPpsRueckmeldungen.DatumZeitStart DESC ")
        Try

            Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(sb.ToString())
                While reader.Read
                    Dim rmDate As DateTime = ConversionHelper.ToDateTime(reader("DatumZeitStart"))
                    ' Truncates to the minute and adds one minute, so 14:37:52 becomes 14:38:00,
                    ' just after the last matching feedback.
                    Return New DateTime(rmDate.Year, rmDate.Month, rmDate.Day, rmDate.Hour, rmDate.Minute, 0, 0).AddMinutes(1)
                End While
            End Using
        Catch ex As Exception
            Throw
        End Try

        Return DateTime.Now
    End Function

    ''' <summary>
    ''' Needs _artikelhelper from splitFertigungsauftrag; it converts Menge into the article's base
    ''' quantity.
    ''' </summary>
    Private Sub refreshBasismenge(ByVal lagerPos As LagerPositionWithArtikel)
        lagerPos.MengeBasis = _artikelhelper.GetMengeBasis(lagerPos.Menge, ArtikelMengenart.Basis)
    End Sub

    ''' <summary>
    ''' Marks every collected feedback ID; an exception stops at the failing ID and propagates to
    ''' the private ProcessGesamtFertigMeldung, which logs it and rolls back an open transaction.
    ''' </summary>
    Private Sub markRueckmeldungen()
        Try
            For Each rmId As Integer In _rueckmeldungenToMark.Keys
                SqlPps.MarkRmToGesamtFM(_man, rmId)
            Next
        Catch ex As Exception
            Throw
        End Try

    End Sub
End Class
