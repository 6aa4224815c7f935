' Builds target Beleg documents from one MdeBeleg and saves them, working either as EK or as VK
' depending on the MdeBeleg kind. Initialize must run first: it picks that kind and the semaphore
' name and creates the two dictionaries. Prepare then fills _abfBelege, one Beleg per distinct
' reference type and ID, either by loading and locking an existing target document or by building
' a new one from the reference or the recipient, and adds the MDE positions. Execute saves every
' collected Beleg in one database transaction, records results and protocol lines, and stores the
' MDE status even when the transaction is rolled back.
Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Tools
Imports belnetor.Shared


Partial Public Class MdeBuildAbf
    Inherits MdeBuildBase
    ''' <summary>
    ''' Target documents keyed as "ReferenzTyp:ReferenzBelId"; Execute saves every value, and
    ''' Dictionary.Add throws if a key is added twice.
    ''' </summary>
    Private _abfBelege As Dictionary(Of String, Beleg)
    ''' <summary>
    ''' Semaphores held for existing target documents loaded by ID, stored under the same key as the
    ''' matching entry in _abfBelege; newly built documents get no entry here.
    ''' </summary>
    Private _semaphoreAbfZielbelege As Dictionary(Of String, Semaphore)
    Private _belegArten As Belegarten
    ''' <summary>
    ''' Set in Initialize; chooses EK or VK for new Beleg objects, for the mandant property lookups
    ''' and for the result type written in Execute.
    ''' </summary>
    Private _erfassungsArt As Erfassungsart
    Private _addInEK As Object
    Private _addInVK As Object
    ''' <summary>
    ''' Semaphore name passed to AquireSemaphore, "Beleg (EK)" or "Beleg (VK)", so EK and VK locks
    ''' on the same ID are kept apart.
    ''' </summary>
    Private _semaName As String

    ''' <summary>
    ''' The base class gets mdeBeleg.Errors rather than the errors argument, so all later entries
    ''' land in the MDE document's error list.
    ''' </summary>
    Public Overrides Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        _belegArten = New Belegarten

        MyBase.Initialize(man, belegjahr, mdeBeleg, mdeBeleg.Errors, autoVerarbeiten)

        ' The result follows validation and the entries so far; the members below are set in
        ' any case, because callers go on with Prepare and Execute whatever it returns.
        Dim ok As Boolean = Validate() AndAlso If(autoVerarbeiten, Me.Errors.Count = 0, Me.Errors.NumberOfErrors = 0)

        ' Created before the kind check, so even an unsupported MdeBeleg leaves Prepare and
        ' Execute with empty dictionaries instead of Nothing.
        _abfBelege = New Dictionary(Of String, Beleg)
        _semaphoreAbfZielbelege = New Dictionary(Of String, Semaphore)

        ' An MdeBelegKennzeichen that is neither EK nor VK logs error 25020 and returns False,
        ' leaving _erfassungsArt and _semaName at their defaults.
        If MdeBelegarten.MdeBelegartIstEK(man, mdeBeleg.MdeBelegKennzeichen) Then
            _erfassungsArt = Erfassungsart.EK
            _semaName = "Beleg (EK)"
        ElseIf MdeBelegarten.MdeBelegartIstVK(man, mdeBeleg.MdeBelegKennzeichen) Then
            _erfassungsArt = Erfassungsart.VK
            _semaName = "Beleg (VK)"
        Else
            Me.Errors.AppendError(25020, "Unsupported MdeBeleg")
            Return False
        End If

        Return ok
    End Function

    Public Overrides Sub Message_MessageBox(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        MyBase.Message_MessageBox(sender, e)
    End Sub

    ''' <summary>
    ''' Builds a new Beleg for one reference and adds it under key; any exception on the way is
    ''' written to Errors and Nothing is returned, so a failed reference leaves no entry and
    ''' initBelege goes on with the next one.
    ''' </summary>
    Private Function getAbfBeleg(ByVal referenzTyp As String, ByVal referenzBelId As Integer, ByVal referenceNummer As String, ByVal key As String) As Beleg
        Try

            Dim tmpBeleg As New Beleg(Man, _erfassungsArt)

            ' The replacement date is written back to MdeBeleg, so the later Liefertermin
            ' fallbacks use the same date.
            If Not DateTimeHelper.IsValidDate(MdeBeleg.Belegdatum) Then MdeBeleg.Belegdatum = DateTime.Today

            If Not tmpBeleg.Initialize(MdeBeleg.Belegkennzeichen, MdeBeleg.Belegdatum.Date, MdeBeleg.Belegjahr) Then
                tmpBeleg.Errors.CopyTo(Errors)
                Throw New OfficeLineException(5400, "Beleg konnte nicht initializiert werden")
            End If

            ' Periode divided by 1000 must convert to Belegjahr; for example a Periode of 5003
            ' with Belegjahr 5 passes, since 5.003 converts to 5.
            If Not ConversionHelper.ToInt16(tmpBeleg.Periode / 1000) = tmpBeleg.Belegjahr Then
                Throw New OfficeLineException(String.Format(My.Resources.errBelegdatumX0AusserhalbGeschaeftsjahrX1, tmpBeleg.Belegdatum.ToShortDateString, tmpBeleg.Belegjahr))
            End If

            ' With no explicit reference but a Vorgang, the reference ID is taken from that
            ' Vorgang.
            If ((referenzBelId = 0) And (MdeBeleg.VorgangID > 0)) Then
                referenzBelId = getReferenzBelIdFromVorgang(MdeBeleg.VorgangID)
            End If

            If referenzBelId > 0 Then

                If (Not tmpBeleg.Transform(referenzBelId, MdeBeleg.Belegkennzeichen, MdeBeleg.Belegdatum, MdeBeleg.Belegjahr, False, True)) Then
                    Throw New OfficeLineException(String.Format(My.Resources.errReferenzbelegFehlt, MdeBeleg.Referenznummer, referenzBelId))
                End If

                tmpBeleg.UserProperty("USER_MdeErfasser") = MdeBeleg.MdeErfasser
            Else
                ' Without a reference the recipient account comes straight from the MDE header.
                tmpBeleg.SetKonto(MdeBeleg.Empfaenger, False)
            End If

            ' Rate type 0 of the Beleg currency for its period.
            tmpBeleg.Fremdwaehrungskurs = Man.WaehrungsManager.GetWaehrung(tmpBeleg.Wkz).GetRate(Man.Id, tmpBeleg.Periode, CType(0, WaehrungskursTyp))


            ' With a reference, belegTransform runs here and once more after the user fields are
            ' copied below.
            If referenzBelId > 0 Then
                belegTransform(tmpBeleg, referenzBelId, True, MdeBeleg)
            Else
                tmpBeleg.ReadStandardTexte(True)
                tmpBeleg.ReadObligatorischeStaffelrabatte()
                tmpBeleg.ReadObligatorischeZuschlaege()
            End If


            'erst nach obligatorischen abfangen.
            If MdeBeleg.VorgangID > 0 And Not tmpBeleg.VorgangsHandle = MdeBeleg.VorgangID Then
                ' Nachfolger anhängen erzeugt eigentlich den vorgangshandle 
                ' nur zur Sicherheit wenn er wirklich nicht gesetzt ist aus dem Datensatz setzen
                tmpBeleg.SetVorgangsHandle(MdeBeleg.VorgangID)
                ' The main Vorgang handle is filled only when it is still zero, so an existing
                ' handle is kept.
                If Not tmpBeleg.Hauptvorgang Is Nothing AndAlso tmpBeleg.Hauptvorgang.Handle = 0 Then tmpBeleg.Hauptvorgang.Handle = MdeBeleg.VorgangID
            End If

            If MdeBeleg.VorgangID > 0 Then
                If _erfassungsArt = Erfassungsart.EK Then
                    tmpBeleg.HauptvorgangsMatchcode = VorgangHelper.GetEKVorgangsMatchcode(Man, MdeBeleg.VorgangID)
                Else
                    tmpBeleg.HauptvorgangsMatchcode = VorgangHelper.GetVKVorgangsMatchcode(Man, MdeBeleg.VorgangID)
                End If
            End If

            ' ekBuchung is used for both kinds despite its name; for VK the Retour statistic flag
            ' is not part of the test.
            Dim ekLagerbestandsfuehrend, vkLagerbestandsfuehrend As Int16
            Dim ekBuchung As Boolean
            Dim bearbeiter As String

            ' Each mandant property is compared with 1; any other value, including empty, leaves
            ' ekBuchung False.
            ekLagerbestandsfuehrend = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200427))
            vkLagerbestandsfuehrend = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200428))

            ekBuchung = False

            If _erfassungsArt = Erfassungsart.EK Then
                If (ekLagerbestandsfuehrend = 1) And (tmpBeleg.Belegart.GleichgewichtsStatistikGeliefert Or tmpBeleg.Belegart.GleichgewichtsStatistikRetour Or tmpBeleg.Belegart.Lagerbuchung) Then
                    ekBuchung = True
                End If
            ElseIf _erfassungsArt = Erfassungsart.VK Then
                If (vkLagerbestandsfuehrend = 1) And (tmpBeleg.Belegart.GleichgewichtsStatistikGeliefert Or tmpBeleg.Belegart.Lagerbuchung) Then
                    ekBuchung = True
                End If
            End If


            ' Set again here so a Beleg built without a reference also carries the MDE capturer.
            tmpBeleg.UserProperty("USER_MdeErfasser") = MdeBeleg.MdeErfasser

            Dim ekLagerleite, vkLagerleite As Int16
            Dim ekLeitBuchung As Boolean
            ekLagerleite = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200455))
            vkLagerleite = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200456))
            ' ekLeitBuchung only decides below whether the MDE capturer becomes the Bearbeiter.
            ekLeitBuchung = False

            If _erfassungsArt = Erfassungsart.EK Then
                If (ekLagerleite = 1) And (tmpBeleg.Belegart.GleichgewichtsStatistikGeliefert Or tmpBeleg.Belegart.GleichgewichtsStatistikRetour Or tmpBeleg.Belegart.Lagerbuchung) Then
                    ekLeitBuchung = True
                End If
            ElseIf _erfassungsArt = Erfassungsart.VK Then
                If (vkLagerleite = 1) And (tmpBeleg.Belegart.GleichgewichtsStatistikGeliefert Or tmpBeleg.Belegart.Lagerbuchung) Then
                    ekLeitBuchung = True
                End If
            End If

            'lagerbestandsführung

            If ekLeitBuchung And Not Info.IsNullOrEmpty(MdeBeleg.MdeErfasser) Then
                bearbeiter = MdeBeleg.MdeErfasser
            Else
                ' Fallback order: Bearbeiter of the reference document, then the MDE header
                ' Bearbeiter, then the logged-in user name.
                bearbeiter = GetOLBearbeiter(Man, referenzBelId, _erfassungsArt)

                If Info.IsNullOrEmpty(bearbeiter) Then
                    If Not Info.IsNullOrEmpty(MdeBeleg.Bearbeiter) Then
                        bearbeiter = MdeBeleg.Bearbeiter
                    Else
                        bearbeiter = Man.Benutzer.Name
                    End If
                End If

            End If

            ' hier soll der Erfasser des Mde-Belegs als Bearbeiter des Belegs gesetzt werden
            If Not tmpBeleg.Bearbeiter = bearbeiter Then
                tmpBeleg.Bearbeiter = bearbeiter
            End If

            ' Without a stock booking the reference header's Liefertermin is read from KHKVKBelege
            ' or KHKEKBelege, filtered by mandant and BelID with an uncommitted read.
            If Not ekBuchung And referenzBelId > 0 Then
                Dim tableName, where As String
                tableName = "KHKVKBelege WITH (ReadUnCommitted)"
                If _erfassungsArt = Erfassungsart.EK Then
                    tableName = "KHKEKBelege WITH (ReadUnCommitted)"
                End If
                where = String.Format("Mandant = {0} AND BelID = {1}", Man.Id.ToString, referenzBelId)
                tmpBeleg.Liefertermin = CType(Man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.Lookup.GetDateTime("Liefertermin", tableName, where)
            End If

            ' An invalid or missing Liefertermin falls back to the MDE document date.
            If Not DateTimeHelper.IsValidDate(tmpBeleg.Liefertermin) Then
                tmpBeleg.Liefertermin = MdeBeleg.Belegdatum
            End If

            Dim liefertermin As DateTime
            ' A stock booking with a valid document date forces the Liefertermin to that date;
            ' otherwise the current value is kept.
            If ekBuchung And DateTimeHelper.IsValidDate(MdeBeleg.Belegdatum) Then
                liefertermin = MdeBeleg.Belegdatum
            Else
                liefertermin = tmpBeleg.Liefertermin
            End If

            Dim lefterminChanged As Boolean

            lefterminChanged = False
            ' Compared as short date strings, so a difference only in the time of day does not
            ' count as a change.
            If Not tmpBeleg.Liefertermin.ToShortDateString = liefertermin.ToShortDateString Then
                tmpBeleg.Liefertermin = liefertermin
                lefterminChanged = True
            End If

            ' Calendar week after DIN 1355 of the final Liefertermin, set in every case.
            tmpBeleg.Lieferwoche = CalendarWeekDIN1355.FromDate(tmpBeleg.Liefertermin).ToInt32

            ' Position Lieferterminen are refreshed only for a stock booking whose date really
            ' changed and that already has positions.
            If (ekBuchung And lefterminChanged) Then

                If DateTimeHelper.IsValidDate(tmpBeleg.Liefertermin) And tmpBeleg.Positionen.Count > 0 Then
                    RefreshLiefertermin(Man, tmpBeleg)
                End If
            End If

            'initvaluta muss hier ohne Transaktion laufen 
            'bei Kreditoren wird im unimplementierten Overload von GetFaelligkeitMitZahlungsbedingungAsDateTime eine Transaktion gestartet
            'die den Semaphor blockiert => danach kann die Hacbl deshalb den Semaphor nicht mehr bekommen. 
            'Devise: Funktionen die in den Beleg schreiben sind möglichst nicht von anderen Funktionen zu unterbrechen
            'die auch schreiben. 


            InitValutaDate(tmpBeleg)

            ' Only for a Belegart with VKProjekt 0; reference handle and Referenznummer are filled
            ' only when the Beleg has none yet.
            If tmpBeleg.Belegart.VKProjekt = 0 Then
                If Not Info.IsNullOrEmpty(referenzBelId) And Info.IsNullOrEmpty(tmpBeleg.HandleReferenzbeleg) Then
                    tmpBeleg.HandleReferenzbeleg = referenzBelId
                    If Info.IsNullOrEmpty(tmpBeleg.Referenznummer) Then
                        tmpBeleg.Referenznummer = MdeBeleg.Referenznummer
                    End If
                End If
            End If

            ' Compared without regard to case; a differing recipient is accepted only when the MDE
            ' recipient equals the account held in the EK or VK specific mandant property,
            ' otherwise error 5532 is thrown.
            If (UCase(tmpBeleg.A0Konto) <> UCase(MdeBeleg.Empfaenger)) Then
                If _erfassungsArt = Erfassungsart.EK Then
                    If UCase(MdeBeleg.Empfaenger) = UCase(ConversionHelper.ToString(Man.PropertyManager.GetValue(250200445))) Then
                    Else
                        Throw New OfficeLineException(5532, "Referenzbeleg und MDE-Beleg haben abweichende Empfänger!")
                    End If
                ElseIf _erfassungsArt = Erfassungsart.VK Then
                    If UCase(MdeBeleg.Empfaenger) = UCase(ConversionHelper.ToString(Man.PropertyManager.GetValue(250200446))) Then
                    Else
                        Throw New OfficeLineException(5532, "Referenzbeleg und MDE-Beleg haben abweichende Empfänger!")
                    End If
                End If
            End If

            ' Each user property read has its own Try with an empty Catch, so a missing field or a
            ' failed conversion leaves the value unchanged and adds nothing to Errors.
            Try
                If tmpBeleg.Erfassungsart = Erfassungsart.EK Then
                    tmpBeleg.EKLieferschein = ConversionHelper.ToString(MdeBeleg.UserProperties.Item("USER_Referenznummer").Value)
                End If
            Catch ex As Exception

            End Try

            ' A non-empty USER_IhreBelegnummer overrides the Referenznummer set above.
            Try
                If Not Info.IsNullOrEmpty(ConversionHelper.ToString(MdeBeleg.UserProperties.Item("USER_IhreBelegnummer").Value)) Then
                    tmpBeleg.Referenznummer = ConversionHelper.ToString(MdeBeleg.UserProperties.Item("USER_IhreBelegnummer").Value)
                End If
            Catch ex As Exception

            End Try

            Try
                If Not Info.IsNullOrEmpty(ConversionHelper.ToString(MdeBeleg.UserProperties.Item("USER_IhrZeichen").Value)) Then
                    tmpBeleg.Referenzzeichen = ConversionHelper.ToString(MdeBeleg.UserProperties.Item("USER_IhrZeichen").Value)
                End If
            Catch ex As Exception

            End Try

            ' Copies every MDE user field whose name also exists on the Beleg; a field that fails
            ' is skipped and the loop goes on.
            For Each extensionField As UserDefinedField In MdeBeleg.UserProperties
                If tmpBeleg.UserProperties.Contains(extensionField.Name) Then
                    Try
                        tmpBeleg.UserProperties.Item(extensionField.Name).Value = extensionField.Value
                    Catch ex As Exception
                    End Try
                End If
            Next

            If referenzBelId > 0 Then
                belegTransform(tmpBeleg, referenzBelId, True, MdeBeleg)
            End If

            tmpBeleg.RefreshSepaMandat(True, False)

            ' A key already present makes Add throw, which the Catch below turns into a logged
            ' error and a Nothing result.
            _abfBelege.Add(key, tmpBeleg)

            Return tmpBeleg
        Catch ex As Exception
            LogError(ex, Errors)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Erzeugt einen Beleg, initialisiert ihn allerdings, in dem er keine Änderungen vornimmt. 
    ''' </summary>
    ''' <param name="belId">ID des Belegs mit dem ein Soll- oder Folgebeleg fortgesetzt werden soll.</param>
    ''' <param name="key">key der später verwendet wird um den BelID im Projekt _abfBelege zu finden.</param>
    ''' <returns>Beleg-Objekt.</returns>
    Private Function getAbfBeleg(ByVal belId As Integer, ByVal key As String) As Beleg
        ' Loads an existing target document by ID, locked by a semaphore in mode 2; exceptions
        ' here are not caught and leave Prepare through initBelege.
        If (belId = 0) Then Throw New ArgumentException("belId")
        Dim sem As Semaphore = Man.MultiUserServiceMain.AquireSemaphore(_semaName, belId.ToString(), CType(2, SemaphoreLockMode))
        ' A failed lock throws with the name of the user holding it.
        If sem.Failed Then
            Throw New OfficeLineException(5400, String.Format(My.Resources.ErrBelegGespert, sem.LockUser))
        End If

        Dim tmpBeleg As New Beleg(Man, _erfassungsArt)
        If Not tmpBeleg.Load(belId) Then 'tmpBeleg.Load lädt das gesamte Beleg-Objekt und recalc.
            tmpBeleg = Nothing
            ' The semaphore is released when loading fails, so no lock stays behind for a document
            ' that is not collected.
            ToolsErrors.DisposeSemaphore(sem)
            Throw New OfficeLineException(5400, String.Format("Beleg (ID={0}) konnte nicht initializiert werden", belId))
        End If

        ' Semaphore and Beleg are stored under the same key; only documents loaded this way have
        ' an entry in _semaphoreAbfZielbelege.
        _semaphoreAbfZielbelege.Add(key, sem)
        _abfBelege.Add(key, tmpBeleg)

        Return tmpBeleg
    End Function

    Private Function getAbfBeleg(ByVal referenzTyp As String, ByVal referenzBelId As Integer, ByVal referenzNummer As String) As Beleg
        ' For example referenzTyp "A" with ID 17 gives "A:17"; positions with the same type and ID
        ' share one Beleg, and the Referenznummer plays no part in the key.
        Dim key As String = String.Format("{0}:{1}", referenzTyp, referenzBelId)
        If _abfBelege.ContainsKey(key) Then
            Return _abfBelege(key)
        Else
            Dim belId As Integer = 0
            ' A nonzero continuation mode looks up an existing target ID, passing the MDE
            ' Sollbeleg in Sollbeleg mode and Nothing in Vorgang mode; this lookup uses the header
            ' ReferenzBelId of MdeBeleg.
            If Not MdeBelegarten.MdeBelegartZielbelegFortsetzenModus(Man, MdeBeleg.MdeBelegKennzeichen) = 0 Then
                If MdeBelegarten.MdeBelegartZielbelegFortsetzenModus(Man, MdeBeleg.MdeBelegKennzeichen) = MdeEnum.MdeZielbelegFortsetzenModus.Sollbeleg Then
                    belId = glGetOLZielbelegID(Man, MdeBeleg.MdeBelegKennzeichen, MdeBeleg.ReferenzBelId, MdeBeleg.MdeSollbeleg)
                ElseIf MdeBelegarten.MdeBelegartZielbelegFortsetzenModus(Man, MdeBeleg.MdeBelegKennzeichen) = MdeEnum.MdeZielbelegFortsetzenModus.Vorgang Then
                    belId = glGetOLZielbelegID(Man, MdeBeleg.MdeBelegKennzeichen, MdeBeleg.ReferenzBelId, Nothing)
                End If

                ' A found ID continues that document; with no ID, or mode 0, a new Beleg is built.
                If belId > 0 Then
                    Return getAbfBeleg(belId, key)
                End If
            End If
            Return getAbfBeleg(referenzTyp, referenzBelId, referenzNummer, key)
        End If
    End Function

    ''' <summary>
    ''' Fixed order: the target documents are collected first, then the MDE document is prepared,
    ''' then its positions are added.
    ''' </summary>
    Public Overrides Sub Prepare()
        initBelege()
        MdeBelegVorbereiten()
        addPositionen()
    End Sub

    ''' <summary>
    ''' All saves, the Sollbeleg update and closing the transport unit share one transaction; status
    ''' and protocol are saved afterwards outside it.
    ''' </summary>
    Public Overrides Sub Execute()
        Dim verarbeiten As Boolean
        Dim transaktionBegonnen As Boolean

        transaktionBegonnen = False
        Try
            Try
                CType(Man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.BeginTransaction()
                transaktionBegonnen = True

                For Each tmpBeleg As Beleg In _abfBelege.Values
                    SaveBeleg(tmpBeleg)

                    If _erfassungsArt = Erfassungsart.EK Then
                        BelegResults.Add(New MdeBelegResult(MdeEnum.MdeResultTypEnum.EK, tmpBeleg.Handle.ToString))
                    Else
                        BelegResults.Add(New MdeBelegResult(MdeEnum.MdeResultTypEnum.VK, tmpBeleg.Handle.ToString))
                    End If

                    ' With AutoVerarbeiten warnings also block processing; Errors gathers entries
                    ' across the loop, so a problem from an earlier Beleg also marks every later
                    ' one as not processed.
                    If AutoVerarbeiten Then verarbeiten = Errors.NumberOfErrors = 0 And Errors.NumberOfWarnings = 0 Else verarbeiten = Errors.NumberOfErrors = 0

                    UpdateBelegStatus(tmpBeleg, verarbeiten)

                    ' Positions count as processed when verarbeiten holds and as not processed
                    ' otherwise; for example 4 positions give 4 and 0, or 0 and 4.
                    MdeProtokoll.AddItem(MdeBeleg,
                                         tmpBeleg.Wkz,
                                         tmpBeleg.Bruttobetrag,
                                         tmpBeleg.Nettobetrag,
                                         CInt(IIf(verarbeiten, tmpBeleg.Positionen.Count, 0)),
                                         CInt(IIf(verarbeiten, 0, tmpBeleg.Positionen.Count)),
                                         tmpBeleg.Belegjahr,
                                         tmpBeleg.Belegdatum,
                                         MdeBeleg.BelIdELBELOR,
                                         MdeBeleg.BelegnummerELBELOR,
                                         Errors.GetDescriptionSummary
                    )
                Next

                SollbelegUpdate()

                If MdeBeleg.TransporteinheitSchliessen Then
                    TransporteinheitSchliessen(Man, MdeBeleg.TransportEinheit, Errors)
                End If

                CType(Man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CommitTransaction()
                transaktionBegonnen = False
            Catch ex As Exception
                ' Any exception is logged and the open transaction rolled back; the flag keeps the
                ' Finally block from rolling back a second time.
                LogError(ex, Errors)
                If transaktionBegonnen Then
                    CType(Man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.RollbackTransaction()
                    transaktionBegonnen = False
                End If
            End Try
        Finally
            ' Catches the case where the Catch block itself fails before its rollback, such as an
            ' exception thrown while logging.
            If transaktionBegonnen Then
                CType(Man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.RollbackTransaction()
                transaktionBegonnen = False
            End If

            ' Runs after commit or rollback, so the MDE status and protocol are written even when
            ' no Beleg was saved.
            SaveBelegStatus()

            MdeProtokoll.Save()
        End Try
    End Sub


    ''' <summary>
    ''' Initialisiert alle abzufangenden Belege
    ''' </summary>
    Private Sub initBelege()
        Try
            ' A Sammelbeleg gets one getAbfBeleg call per position reference and may therefore
            ' produce several target documents; any other MdeBeleg gets one from its header.
            If MdeBeleg.IstSammelbeleg Then
                ' Wenn neuer Sammelbeleg angelegt wird, dann muss es möglich sein, für jede Position einen eigenen Referenzbeleg zu selektieren.
                ' Daher kann ein Sammelbeleg auch mehrere Referenzbelege referenzieren. Der referenzbeleg je Position steht in der EntityMDEPOSREF.

                For Each pos As MdeBelegPosition In MdeBeleg.MdePositionenAll()
                    For Each mdePosRef As MdePositionReferenz In pos.MdePosReferenzen
                        getAbfBeleg(mdePosRef.ReferenzTyp, mdePosRef.ReferenzBelId, mdePosRef.Referenznummer)
                    Next
                Next

            Else
                getAbfBeleg(MdeBeleg.ReferenzTyp, MdeBeleg.ReferenzBelId, MdeBeleg.Referenznummer)
            End If

            ' A Belegart that books out needs Auslagerungsmethode 0, one that books in needs
            ' Einlagerungsmethode 0, 10 or 20; any other LagerbuchungWirkung is not checked, and a
            ' failed check ends Prepare through the rethrow below.
            For Each abfBeleg As Beleg In _abfBelege.Values
                Dim lPaletten As ILadungstraegerContainer
                Select Case abfBeleg.Belegart.LagerbuchungWirkung
                    Case -1
                        If Not Man.PropertyManager.PropertiesAllUsers.LagerwirtschaftAuslagerungsmethode = 0 Then
                            Throw New OfficeLineException(5400, My.Resources.ErrAuslagerungsmethode)
                        End If
                    Case 1
                        If Not (Man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 0 Or Man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 10 Or Man.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode = 20) Then
                            Throw New OfficeLineException(5400, My.Resources.ErrEinlagerungsmethode)
                        End If
                End Select

                ' With pallets, each Beleg gets its own container, filled from the MDE container
                ' when there is one, before Init binds it to the Beleg.
                If MitPaletten Then
                    lPaletten = PalettenIntegrationFactory.GetLadungstraegerContainer(abfBeleg)
                    If Not MdeBeleg.LadungstraegerContainer Is Nothing Then
                        lPaletten.CopyValues(Man, MdeBeleg.LadungstraegerContainer)
                    End If
                    lPaletten.Init(abfBeleg)
                End If

                ' Both bag flags take the same value from AutoVerarbeiten.
                abfBeleg.Bag.ShortValues("belnetorAutoVerarbeiten") = ConversionHelper.ToInt16(AutoVerarbeiten)
                abfBeleg.Bag.ShortValues("belnetorSilentMode") = ConversionHelper.ToInt16(AutoVerarbeiten)

            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' True only for an article position with base quantity 0 when the EK or VK specific mandant
    ''' property converts to True; every other case returns False.
    ''' </summary>
    Private Function skipPosition(ByVal mdePosRef As MdePositionReferenz) As Boolean
        If mdePosRef.Parent.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
            If mdePosRef.MengeBasis = 0 Then
                If _erfassungsArt = Erfassungsart.EK Then
                    If ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200453)) Then
                        Return True
                    End If
                ElseIf _erfassungsArt = Erfassungsart.VK Then
                    If ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200454)) Then
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Without a Sammelbeleg every position reference is overwritten with the header reference
    ''' data, so all positions point to the single Beleg collected in initBelege.
    ''' </summary>
    Private Sub addPositionen()
        Dim positionen As MdePositionen
        Dim i As Integer
        Dim pos As MdeBelegPosition

        positionen = MdeBeleg.MdePositionen

        For i = 0 To positionen.Count - 1

            pos = positionen(i)

            For Each mdePosRef As MdePositionReferenz In pos.MdePosReferenzen

                If Not MdeBeleg.IstSammelbeleg Then
                    mdePosRef.Referenznummer = MdeBeleg.Referenznummer
                    mdePosRef.ReferenzBelId = MdeBeleg.ReferenzBelId
                    mdePosRef.ReferenzTyp = MdeBeleg.ReferenzTyp
                    mdePosRef.ReferenzA0Empfaenger = MdeBeleg.ReferenzA0Empfaenger
                    mdePosRef.ReferenzA1AdressNr = MdeBeleg.ReferenzA1AdressNr
                    mdePosRef.Versandart = MdeBeleg.Versandart
                    mdePosRef.Lieferbedingung = MdeBeleg.Lieferbedingung
                End If

            Next

            ' Only positions with MdeBelPosStID 0 are passed to addPosition.
            If pos.MdeBelPosStID = 0 Then
                addPosition(pos, Nothing, Nothing, True)
            End If

        Next
    End Sub

End Class
