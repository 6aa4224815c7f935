' Turns an MdeBeleg into a picking document: the current KomBeleg held by
' PalettenManager.KommBelegManager. Callers run Initialize, then InitBeleg to fill the header and
' set up the mixed palette, then KomAddPosition once per MDE position, and finally KomSaveBeleg.
' KomSaveBeleg runs the extension hook, the palette bookings, reservation, freight and print
' preparation, status updates and protocol. All steps share the inherited Man, MdeBeleg, Errors
' and PalettenManager. Each step reports failure both as a Boolean and as entries in Errors, and a
' later step skips its work once Errors or its own hasErrors flag shows a failure.
Imports belnetor.Mde
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.Tools
Imports sag = Renlarex.OfficeLine.Engine
Imports abamde = belnetor.OfficeLine.Wawi.MDE
Imports abaInt = belnetor.OfficeLine.Integration
Imports abaIntPal = belnetor.OfficeLine.Integration.Paletten

''' <summary>
''' Man, MdeBeleg, Errors, PalettenManager, UseOwnMeter and QuellPaletten are used without
''' qualification and are not declared in this class; this class adds only the picking-specific
''' init, position and save steps.
''' </summary>
Public Class MdeBuildKomm
    Inherits MdeBuildBase

#Region "members"

    ''' <summary>
    ''' Set from the ByRef argument of InitBeleg; no other member of this class reads or writes it.
    ''' </summary>
    Private _addInKomm As Object
    Private Const _modulname As String = "MdeBuildKomm"

#End Region

#Region "events"

    ''' <summary>
    ''' KomSaveBeleg raises either MeterInit and MeterRemove or StatusSet and StatusReset, chosen by
    ''' UseOwnMeter. It raises one at the start and the other at the end when no exception escapes.
    ''' MeterUpdate is not raised in this class.
    ''' </summary>
    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)
    Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)
    Public Event StatusReset As EventHandler(Of EventArgs)

#End Region

#Region "properties"

    ''' <summary>
    ''' Not cached: each read returns whatever KommBelegManager currently holds, so it reflects the
    ''' document set up by InitBeleg.
    ''' </summary>
    Public ReadOnly Property KomBeleg As IKomBeleg
        Get
            Return PalettenManager.KommBelegManager.CurrentKomBeleg
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Passes all five arguments through to the base class unchanged; run it before InitBeleg,
    ''' which reads MdeBeleg, Man and Errors.
    ''' </summary>
    Public Overrides Function Initialize(ByVal man As sag.Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        Return MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)
    End Function

    ''' <summary>
    ''' Fills the current KomBeleg header from MdeBeleg, initialises the mixed palette and, when the
    ''' recipient resolves to an address, sets that address on the result palette. Returns True only
    ''' when none of these failed and the manager reported no errors.
    ''' </summary>
    Public Function InitBeleg(ByRef addIn As Object) As Boolean
        Dim adrID As Integer = 0

        Try
            _addInKomm = addIn

            ' Falls back to the current time when Belegdatum is not a valid date.
            Dim d As DateTime
            If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(MdeBeleg.Belegdatum) Then
                d = MdeBeleg.Belegdatum
            Else
                d = Now
            End If

            ' Round-trips through the short date string to drop the time part, so a value at 14:35
            ' becomes the same day at 00:00. Only the header gets this stripped date;
            ' InitMischpalette below still receives d with its time.
            Dim belDatum As Date = Renlarex.Core.Tools.ConversionHelper.ToDateTime(d.ToShortDateString)
            Dim hasErrors As Boolean = False
            Dim errMsg As String = ""

            PalettenManager.KommBelegManager.SetDestinationPalette(Nothing)

            With PalettenManager.KommBelegManager.CurrentKomBeleg
                .BelegKennzeichen = MdeBeleg.Belegkennzeichen
                PalettenManager.KommBelegManager.CurrentKomBeleg.MdeBelegkennzeichen = MdeBeleg.Belegkennzeichen
                .Standardtext = MdeBelegarten.MdeBelegartStandardtext(Man, MdeBeleg.MdeBelegKennzeichen)
                .Belegdatum = belDatum
                ' Bearbeiter is taken from the first non-empty source: MdeErfasser, then
                ' MdeBeleg.Bearbeiter, then the name of the logged-in user.
                If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(MdeBeleg.MdeErfasser) Then
                    .Bearbeiter = MdeBeleg.MdeErfasser
                Else
                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(MdeBeleg.Bearbeiter) Then
                        .Bearbeiter = MdeBeleg.Bearbeiter
                    Else
                        .Bearbeiter = Man.Benutzer.Name
                    End If
                End If

                ' Recipient data is handled only for document types that need a recipient.
                ' A0Empfaenger is assigned even when Empfaenger is empty; only the address lookup
                ' is skipped then.
                If Not MdeBelegarten.MdeBelegartIstOhneEmpfaenger(Man, MdeBeleg.MdeBelegKennzeichen) Then
                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(MdeBeleg.Empfaenger) Then
                        ' Builds the lookup condition from the client id and the account number,
                        ' quoted via ToSqlString. GetInt32 yields 0 when no row matches, which
                        ' later skips SetAdresse.
                        Dim condition As String = String.Concat("(Mandant = ", CStr(Man.Id), ")")
                        condition = String.Concat(condition, " AND (Kto = ", Renlarex.Core.Tools.SqlStrings.ToSqlString(MdeBeleg.Empfaenger), ")")
                        adrID = Man.MainDevice.GenericConnection.Lookup.GetInt32("Adresse", "ELBELORKontokorrent", condition, 0)
                    End If
                    .A0Empfaenger = MdeBeleg.Empfaenger
                End If
                ' Keeps an order number already present on the KomBeleg; MdeBeleg.Bestellnummer is
                ' used only when the header has none.
                If hasErrors = False And Renlarex.Core.Tools.Info.IsNullOrEmpty(PalettenManager.KommBelegManager.CurrentKomBeleg.Bestellnummer) Then
                    .Bestellnummer = MdeBeleg.Bestellnummer
                End If
            End With

            ' Reads a client property by its numeric id as a string and hands it unchanged to
            ' InitMischpalette.
            Dim tmlArbeitsmodus As String = Renlarex.Core.Tools.ConversionHelper.ToString(Man.PropertyManager.GetValue(250203930))

            If hasErrors = False Then
                If PalettenManager.KommBelegManager.InitMischpalette(d, MdeBeleg.Empfaenger, MdeBeleg.Bestellnummer, tmlArbeitsmodus, MdeBeleg.FaBelID) = False Then
                    hasErrors = True
                End If
                ' The address is applied only after the mixed palette initialised and only when
                ' the lookup found a row, since it is written onto the result palette.
                If hasErrors = False And adrID > 0 Then
                    Dim palDP As abaIntPal.IPalettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider
                    If palDP.SetAdresse(Man, PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette, adrID, True) = False Then
                        hasErrors = True
                    End If
                End If
            End If

            ' Errors collected by the manager count as failure even when both calls above returned
            ' True.
            If PalettenManager.KommBelegManager.Errors.Count > 0 Then
                hasErrors = True
            End If

            ' On failure Errors ends up holding exactly one error with code 5400. With no prior
            ' entries, its text is the manager's error summary. With prior entries, their summary
            ' is used and the originals are cleared first.
            If hasErrors Then
                If (Errors.Count = 0) Then
                    errMsg = PalettenManager.KommBelegManager.Errors.GetDescriptionSummary()
                    errMsg = String.Format("Kommissionierbeleg initialisieren fehlgeschlagen. {0}", errMsg)
                    Errors.AppendError(5400, errMsg, False)
                Else
                    errMsg = String.Format("Kommissionierbeleg initialisieren fehlgeschlagen: {0}", Errors.GetDescriptionSummary())
                    Errors.Clear()
                    Errors.AppendError(5400, errMsg, False)
                End If
                Debug.Print(errMsg)
            End If

            Return Not hasErrors

        Catch ex As Exception
            ' No Return follows, so after logging the function yields its default value False.
            abaInt.Tools.LogError(ex, Errors)
        End Try
    End Function

    ''' <summary>
    ''' Adds one manager position per reference of mdePos, then recurses into bill-of-material
    ''' children. Returns False when the KomBeleg collected errors, a child failed, or an exception
    ''' occurred.
    ''' </summary>
    Public Function KomAddPosition(ByVal mdePos As MdeBelegPosition) As Boolean
        Dim hasErrors As Boolean

        Try
            hasErrors = False

            Debug.Print(String.Format("{0} Methode '{1}' für StuecklistenTyp '{2}' aufgerufen.",
                                   mdePos.Errors.ParentErrorPrefix, String.Concat(TypeName(Me), "::KomAddPosition"), mdePos.StuecklistenTyp))

            Dim palPos As IKomBelegPosition
            ' Each reference carries its own quantity, base quantity, batches and serial numbers,
            ' so a single MDE position can produce several picking positions.
            For i As Integer = 0 To mdePos.MdePosReferenzen.Count - 1
                Dim mdePosRef As MdePositionReferenz = mdePos.MdePosReferenzen(i)
                Dim quellePalPos As IPalettePosition = Nothing
                ' Only the first reference palette supplies the source palette position; without
                ' any, Nothing is passed and no source palette is named.
                If mdePosRef.MdePosRefPaletten.Count > 0 Then
                    Dim refPal As abamde.MdePositionRefPal = mdePosRef.MdePosRefPaletten(0)
                    quellePalPos = refPal.PalettePosition
                End If

                Dim abaIntChargenCol As abaInt.ChargenCollection
                ' Batch entries are converted into the integration ChargenCollection and serial
                ' numbers copied into a new collection, which are the types AddPosition takes.
                abaIntChargenCol = New abaInt.ChargenCollection(mdePosRef.MdePosRefChargen.ToChargenEintragCollection)

                Dim abaLagSernrnCol As New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
                abaLagSernrnCol.AddRange(mdePosRef.Seriennummern)

                palPos = PalettenManager.KommBelegManager.AddPosition(mdePos.Artikelnummer, mdePos.AuspraegungID, mdePosRef.Menge, mdePos.Mengeneinheit,
                                                                      mdePos.MengeArt, mdePosRef.MengeBasis, abaIntChargenCol, abaLagSernrnCol, Nothing,
                                                                      mdePos.HerkunftsLPKennung, mdePos.LagerplatzID, quellePalPos)

                ' The reference stock id and the bill-of-material type go onto the target palette
                ' position created by AddPosition, not onto the picking position itself.
                palPos.ZielPalettePosition.ReferenzBelPosStID = mdePosRef.ReferenzBelPosStId
                palPos.ZielPalettePosition.StuecklistenTyp = mdePos.StuecklistenTyp

                ' For references of type "FA", the target ids are set only when positive; zero or
                ' negative ids leave the target fields as AddPosition created them.
                If mdePosRef.ReferenzTyp = "FA" Then
                    If mdePosRef.ReferenzBelId > 0 Then
                        palPos.ZielPalettePosition.ZielFaBelID = mdePosRef.ReferenzBelId
                    End If
                    If mdePosRef.ReferenzBelPosId > 0 Then
                        palPos.ZielPalettePosition.ZielFaBelPosID = mdePosRef.ReferenzBelPosId
                    End If
                End If
            Next

            ' The raw summary goes to the position's errors, while Errors gets it wrapped by
            ' errPosMeldung with the position index, both with code 5403.
            If KomBeleg.Errors.Count > 0 Then
                hasErrors = True
                Dim errMsg As String = KomBeleg.Errors.GetDescriptionSummary()
                mdePos.Errors.AppendError(5403, errMsg, False)
                errMsg = String.Format(My.Resources.errPosMeldung, mdePos.PosIndex, errMsg)
                Errors.AppendError(5403, errMsg, False)
            End If

            If hasErrors = False Then
                ' Children are processed only when the parent succeeded and the type is not
                ' NichtAufloesen. Each child runs through this same method, so nested lists are
                ' resolved to any depth. The loop stops at the first failing child.
                If mdePos.StuecklistenTyp <> MdeEnum.aoMdePosAuflStueckStueckliste.NichtAufloesen Then
                    For Each sListPos As MdeBelegPosition In mdePos.Stueckliste
                        If hasErrors Then Exit For
                        If KomAddPosition(sListPos) = False Then
                            Dim errMsg As String = String.Format("Stuecklistenelement '' hinzufügen fehlgeschlagen. (Artikel '{0}')", sListPos.Artikelnummer)
                            errMsg = String.Format(My.Resources.errPosMeldung, mdePos.PosIndex, errMsg)
                            Errors.AppendError(5403, errMsg, False)
                            mdePos.Errors.AppendError(5403, errMsg)
                            hasErrors = True
                        End If
                    Next
                End If
            End If

            Return Not hasErrors

        Catch ex As Exception
            ' Setting the flag makes the Finally log report failure. The function then returns its
            ' default value False.
            hasErrors = True
            abaInt.Tools.LogError(ex, Errors)
        Finally
            ' Logs whether the call succeeded together with the current error and warning counts
            ' of Errors.
            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)",
                                   mdePos.Errors.ParentErrorPrefix, String.Concat(TypeName(Me), "::KomAddPosition"),
                                   hasErrors = False, Errors.NumberOfErrors, Errors.NumberOfWarnings))
        End Try
    End Function

    ''' <summary>
    ''' Runs the save steps in a fixed order, each skipped once hasErrors is set. When
    ''' useOwnTransaction is True, a transaction opened here is committed on success or rolled back
    ''' on failure. Status updates, error merging and the protocol run in either case.
    ''' </summary>
    Public Function KomSaveBeleg(silentValidation As Boolean, useOwnTransaction As Boolean) As Boolean
        Dim hasErrors As Boolean = False
        Dim badall As New Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Dim transOpen As Boolean
        Dim inAnzahl As Integer
        Dim ouAnzahl As Integer
        Dim jobHandle As String

        Try
            Debug.Print(String.Format("{0} Methode '{1}' aufgerufen.", MdeBeleg.Errors.ParentErrorPrefix, String.Concat(TypeName(Me), "::KomSaveBeleg")))

            ' Errors already present, for example from InitBeleg or KomAddPosition, block the
            ' transaction and every gated step; only status, protocol and events still run.
            If Errors.NumberOfErrors > 0 Then
                Debug.Print("KomSaveBeleg - Me.Errors: " & Errors.GetDescriptionSummary)
                hasErrors = True
            End If

            inAnzahl = 0
            ouAnzahl = 0

            If Not hasErrors Then
                If useOwnTransaction Then
                    Man.MainDevice.GenericConnection.BeginTransaction()
                    transOpen = True
                End If
            End If

            ' The meter is started with a total of 1.
            If UseOwnMeter Then
                RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.KommBelegSave, 1))
            Else
                RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.KommBelegSave))
            End If

            If Not hasErrors Then
                ' Only the first load carrier of the container, requested with cause Undefiniert,
                ' names the carrier set on the result palette; an empty collection skips this.
                If Not Me.MdeBeleg.LadungstraegerContainer Is Nothing Then
                    Dim pals As LadungstraegerCollectionBase = Me.MdeBeleg.LadungstraegerContainer.GetLadungstraegerCol(Man, PalettenEnum.AbfLadungstraegerVerursacher.Undefiniert)
                    If pals.Count > 0 Then
                        Dim palletName As String = pals(0).Kennzeichen
                        Dim palDP As abaIntPal.IPalettenDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider
                        palDP.SetLadungstraeger(Man, KomBeleg.ResultPalette, palletName)
                        palDP = Nothing
                    End If
                End If
            End If

            If Not hasErrors Then
                ' The GARRITIX extension can stop the save either by setting Cancel or by adding
                ' errors.
                Dim garritix As GarritixContextMdeBuildKom = New GarritixContextMdeBuildKom(Me, Errors)
                ' The extension receives this builder and Errors.
                Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildKomSave), garritix)
                If garritix.Cancel Then hasErrors = True
                If Errors.NumberOfErrors > 0 Then hasErrors = True
            End If

            If Not hasErrors Then
                CreateMdeBelegRuestzeit()
            End If

            'Palettenverladeauftrag erzeugen
            Dim verladePaletten As New PalettenCollectionBase(Man, Nothing, New Renlarex.OfficeLine.Shared.ApplicationStateInfo())

            ' Gathers the result palette of every managed KomBeleg, skipping palettes already
            ' added, so documents sharing one result palette add it only once.
            If Not hasErrors Then
                For Each ipal As IKomBeleg In PalettenManager.KommBelegManager.KomBelege
                    If Not verladePaletten.Contains(ipal.ResultPalette) Then
                        verladePaletten.Add(ipal.ResultPalette)
                    End If
                Next
            End If

            ' ExecuteAfterOL runs only when ExecuteBeforeOL succeeded.
            If Not hasErrors Then hasErrors = Not PalettenManager.ExecuteBeforeOL()
            If Not hasErrors Then hasErrors = Not PalettenManager.ExecuteAfterOL()

            If Not hasErrors Then
                ' Failure of the reservation is detected only through new error entries in Errors.
                abamde.BusinessLogic.ReservierungHelper.ReservierePalettenForProdAuftrag(Man, MdeBeleg, QuellPaletten, verladePaletten, Errors)
                If Errors.NumberOfErrors > 0 Then hasErrors = True
            End If

            If Not hasErrors Then
                ' The freight note and the print preparation both work on the palettes collected
                ' above.
                PrepareFrachtzettel(verladePaletten)
            End If

            If Not hasErrors Then
                PrintPalettenPrepare(verladePaletten, 0)
            End If

            ' The booking counts are read whether or not errors occurred, because the protocol
            ' below records them in both cases.
            inAnzahl = PalettenManager.KommBelegManager.AnzahlBuchungenOK
            ouAnzahl = PalettenManager.KommBelegManager.AnzahlBuchungenFehlerhaft

            If Not hasErrors Then
                ' The transport unit is closed only when MdeBeleg asks for it and all earlier
                ' steps succeeded.
                If Me.MdeBeleg.TransporteinheitSchliessen Then
                    If MdeBasicFunctions.TransporteinheitSchliessen(Man, Me.MdeBeleg.TransportEinheit, Errors) = False Then
                        hasErrors = True
                    End If
                End If
            End If

            ' Merges errors from the KomBeleg and the palette manager into Errors so that MdeBeleg
            ' and the protocol see them. This does not change hasErrors.
            KomBeleg.Errors.CopyTo(Errors)
            PalettenManager.Errors.CopyTo(Errors)

            jobHandle = String.Empty

            ' The job handle stays empty on failure or when the KomBeleg has no storage job.
            If Not hasErrors Then
                If PalettenManager.KommBelegManager.CurrentKomBeleg.LagerJob IsNot Nothing Then
                    jobHandle = Renlarex.Core.Tools.ConversionHelper.ToString(PalettenManager.KommBelegManager.CurrentKomBeleg.LagerJob.JobHandle)
                End If
            End If

            ' Written before the commit; if the commit later fails, the failure branch writes the
            ' status again with False.
            UpdateBelegStatus(hasErrors = False, PalettenManager.KommBelegManager.CurrentKomBeleg.BelID, jobHandle)

            Dim mdePos As MdeBelegPosition
            Dim mPosRef As MdePositionReferenz
            Dim positionen As MdePositionen = Me.MdeBeleg.MdePositionen
            ' Only article-type positions have their references updated, each with the same
            ' success flag and job handle.
            For r As Integer = 0 To positionen.Count - 1
                mdePos = positionen(r)
                If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                    For t As Integer = 0 To mdePos.MdePosReferenzen.Count - 1
                        mPosRef = mdePos.MdePosReferenzen(t)
                        UpdatePosReferenzStatus(hasErrors = False, mPosRef, KomBeleg.BelID, jobHandle, 0)
                    Next
                    mPosRef = Nothing
                End If
            Next
            mdePos = Nothing

            ' Runs inside the still open transaction, so a later commit failure or rollback also
            ' covers it.
            If Not hasErrors Then SollbelegUpdate()

            Dim xx As New Renlarex.OfficeLine.Shared.ApplicationStateInfo

            If Not hasErrors Then
                Debug.Print("Kommissionierbeleg speichern ok")

                'Transaktion schliessen
                If transOpen Then
                    ' A failed commit is reported with code 5400 in both Errors and
                    ' MdeBeleg.Errors and switches into the failure branch below.
                    If MdeBasicFunctions.TryCommitTrans(Man, xx) = True Then
                        transOpen = False
                    Else
                        hasErrors = True
                        Errors.AppendError(5400, "Kommissionierung fehlgeschlagen: " & xx.GetDescriptionSummary())
                        MdeBeleg.Errors.AppendError(5400, "Kommissionierung fehlgeschlagen: " & xx.GetDescriptionSummary())
                        xx.Clear()
                    End If
                End If
            End If

            ' The failure branch marks the document and every article reference as failed before
            ' rolling back a transaction opened here.
            If hasErrors Then
                Debug.Print("Kommissionierbeleg speichern fehlgeschlagen: " & Errors.GetDescriptionSummary())
                UpdateBelegStatus(False, PalettenManager.KommBelegManager.CurrentKomBeleg.BelID, jobHandle)
                For r As Integer = 0 To positionen.Count - 1
                    mdePos = positionen(r)
                    If mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                        For t As Integer = 0 To mdePos.MdePosReferenzen.Count - 1
                            mPosRef = mdePos.MdePosReferenzen(t)
                            UpdatePosReferenzStatus(False, mPosRef, KomBeleg.BelID, jobHandle, 0)
                        Next
                        mPosRef = Nothing
                    End If
                Next
                mdePos = Nothing

                If transOpen Then
                    Debug.Print("Transaktion wird zurückgerollt (Rollback).")
                    Man.MainDevice.GenericConnection.RollbackTransaction()
                    transOpen = False
                End If
            End If

            ' By now any transaction opened here has been committed or rolled back. badall holds a
            ' snapshot whose summary is stored with every protocol entry.
            Errors.CopyTo(MdeBeleg.Errors)
            Errors.CopyTo(badall)

            ' Adds one protocol entry per managed KomBeleg; all entries share the same booking
            ' counts, job handle and error summary.
            For Each palBeleg As IKomBeleg In PalettenManager.KommBelegManager.KomBelege
                MdeProtokoll.AddItem(MdeBeleg,
                                     String.Empty,
                                     0,
                                     0,
                                     inAnzahl,
                                     ouAnzahl,
                                     palBeleg.A0Empfaenger,
                                     palBeleg.A0Matchcode,
                                     palBeleg.Belegjahr,
                                     palBeleg.Belegdatum,
                                     palBeleg.BelID,
                                     jobHandle,
                                     palBeleg.BelegKennzeichen,
                                     MdeBeleg.Belegart,
                                     badall.GetDescriptionSummary)
            Next

            'Statusupdate Lagerung
            SaveBelegStatus()

            ' The protocol is saved after the storage status, on both success and failure.
            MdeProtokoll.Save()

            ' Closes whichever of the meter or status display was opened at the start.
            If UseOwnMeter Then
                RaiseEvent MeterRemove(Me, New EventArgs)
            Else
                RaiseEvent StatusReset(Me, New EventArgs)
            End If

            Return Not hasErrors

        Catch ex As Exception
            ' An exception rolls back a transaction opened here and returns False; the closing
            ' meter or status event is not raised on this path.
            hasErrors = True
            If transOpen Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                transOpen = False
            End If
            abaInt.Tools.LogError(ex, Errors)
            Return False
        Finally
            ' Logs the outcome and current error and warning counts even when an exception
            ' returned early.
            Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)",
                                   MdeBeleg.Errors.ParentErrorPrefix, String.Concat(TypeName(Me), "::KomSaveBeleg"),
                                   hasErrors = False, Errors.NumberOfErrors, Errors.NumberOfWarnings))
        End Try
    End Function

End Class
