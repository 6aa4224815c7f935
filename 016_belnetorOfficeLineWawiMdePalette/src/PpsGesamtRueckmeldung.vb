' Turns the positions of an MDE document into combined production completion confirmations, one
' per production order. Initialize reads switches from the document type's command text. Execute
' then optionally creates charges and pallets for each position reference, and in correction mode
' queues earlier confirmations for deletion. It groups references by order while merging their
' storage quantities and pallet positions, then loads each order and prepares its confirmation.
' Save deletes the queued confirmations and books the new ones in one transaction; Execute's
' Finally block writes the protocol and document status on success and on failure.
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten

Public Class PpsGesamtRueckmeldung
    Inherits MdeBuildBaseCore

    ''' <summary>
    ''' These four switches are read in Initialize and must be set before Execute, because
    ''' CreateCharge, CreatePalette, the correction branch and the order load all depend on them.
    ''' </summary>
    Private _mitUnterbaugruppen As Boolean
    Private _createPalette As Boolean
    Private _createCharge As Boolean
    Private _istKorrekturBuchung As Boolean

    ''' <summary>
    ''' Earlier confirmations found through batch ids in correction mode; Save extracts their
    ''' pallets and deletes them before any new confirmation is booked.
    ''' </summary>
    Private _reuckmeldungen2Delete As List(Of Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
    ''' <summary>
    ''' Batch ids already queued, so a batch shared by several pallets contributes its confirmations
    ''' only once.
    ''' </summary>
    Private _batchIds2Delete As HashSet(Of Integer)

    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As belnetor.OfficeLine.Wawi.MDE.MdeBeleg, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        ' The base result is returned unchanged; the switches and lists below are set even when
        ' the base initialisation fails.
        Dim result = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        '03.06.2016 D680-12432 Einstelungen aus Belegarten verarbeiten
        Dim cmd = Renlarex.Core.Tools.ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", String.Format("Kennzeichen = {0}", Renlarex.Core.Tools.SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))))
        ' Each switch is a named parameter inside the command text of the document type row whose
        ' Kennzeichen matches the MDE document's identifier.
        _mitUnterbaugruppen = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Renlarex.Core.Tools.Expression.GetParameter(cmd, "MitUnterbaugruppen"))
        _createPalette = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Renlarex.Core.Tools.Expression.GetParameter(cmd, "CreatePalette"))
        _istKorrekturBuchung = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Renlarex.Core.Tools.Expression.GetParameter(cmd, "IstKorrekturBuchung"))
        _createCharge = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Renlarex.Core.Tools.Expression.GetParameter(cmd, "CreateCharge"))

        ' Both lists are recreated here, so each initialised run starts with nothing queued for
        ' deletion.
        _reuckmeldungen2Delete = New List(Of Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)()
        _batchIds2Delete = New HashSet(Of Integer)()
        Return result
    End Function


    Public Overrides Sub Execute()
        Dim verarbeitungErfolgt As Boolean
        Try
            ' The meter is set to three steps, one for each OnMeterUpdate call in the Try block.
            OnMeterInit(New Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs("Beleg verarbeiten...", 3))

            MdeBelegVorbereiten()

            OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs())

            'Gruppieren
            Dim rmGroup = New GesamtRmGroup()

            For Each mdePosition As MdeBelegPosition In MdeBeleg.MdePositionen

                For Each posRef As MdePositionReferenz In mdePosition.MdePosReferenzen
                    Dim faBelId As Integer
                    '20.02.2014 S890-9390 Aufruf von Neuerstellerfunktion für Chargen die bei Krumped Items nicht gefüllt sind
                    '09.08.2016 S890-15030+S890-9676
                    CreateCharge(posRef)
                    ' Charges and pallets are created before the pallet loop below, so a pallet
                    ' created here is already in MdePosRefPaletten and gets grouped and booked.
                    CreatePalette(posRef)

                    ' A document-level order id of -1 makes each reference use its own
                    ' ReferenzBelId; any other value puts every reference under the document's
                    ' order. With FaBelID -1 and references 101 and 102, two groups result.
                    faBelId = CInt(IIf(MdeBeleg.FaBelID = -1, posRef.ReferenzBelId, MdeBeleg.FaBelID))
                    For Each mdePosRefPal As MdePositionRefPal In posRef.MdePosRefPaletten
                        ' A zero order id is taken from the pallet; faBelId is not reset inside
                        ' this loop, so the first pallet's order number is kept.
                        If faBelId = 0 Then
                            faBelId = CType(mdePosRefPal.Palette, Wawi.RENROZO.Paletten.Palette).ProdAuftragNummer
                        End If

                        If _istKorrekturBuchung Then
                            ' Looks up the newest batch id booked for this order, shipping unit
                            ' and year; 0 means none was found.
                            Dim batchId = GetLastBatchId(Man, faBelId, CLng(mdePosRefPal.Versandeinheit), mdePosRefPal.Belegjahr)

                            ' HashSet.Add returns False for an id already present, so the
                            ' confirmations of a batch are queued once even when several pallets
                            ' point to it.
                            If batchId > 0 AndAlso _batchIds2Delete.Add(batchId) Then
                                _reuckmeldungen2Delete.AddRange(belnetor.Sage100.Integration.Pps.RueckmeldungProvider.GetRueckmeldungenByBatchId(Man, {batchId}))
                            End If
                        End If
                    Next

                    ' gruppenobjekt suchen
                    ' lagerplatz setzen
                    ' lc addieren
                    Dim gruppe = rmGroup.GetGroup(faBelId, Me)
                    ' The storage place is overwritten for every reference, so the last reference
                    ' processed for an order decides the group's place.
                    gruppe.LagerPos.PlatzHandle = posRef.Parent.LagerplatzID
                    Dim lp = posRef.ToLagerPos()
                    ' The quantity comes from the parent position in quantity kind 3; Merge then
                    ' folds it into the group's running storage position.
                    lp.Menge = posRef.Parent.GetMenge(CType(3, Renlarex.OfficeLine.Engine.ArtikelMengenart))
                    gruppe.LagerPos = OfficeLine.Integration.LagerPositionExtensions.Merge(gruppe.LagerPos, lp)
                    ' pps pallet hinzufügen
                    For Each mdePosRefPal As MdePositionRefPal In posRef.MdePosRefPaletten
                        ' Each pallet position receives the quantity of lp before it is queued for
                        ' booking in Save.
                        mdePosRefPal.PalettePosition.SetMenge(lp, Nothing)
                        gruppe.PalettePositionen.Add(mdePosRefPal.PalettePosition)
                    Next


                Next
            Next
            OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs())

            Dim m_rueckmeldungList = New List(Of OfficeLine.Integration.Pps.GesamtFM)()


            For Each kvp As KeyValuePair(Of Integer, GesamtRMGroupItem) In rmGroup.Groups
                Dim fa As New Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(Man)
                ' A failed order load throws, so the whole run ends in the Catch block and Save is
                ' never reached.
                If Not fa.Load(kvp.Key, _mitUnterbaugruppen) Then
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(fa.Errors.GetDescriptionSummary())
                End If

                ' The confirmation neither finishes the order nor reports subassemblies as
                ' complete.
                kvp.Value.GesamtRm = New belnetor.Sage100.Integration.Pps.GesamtFm(Man) With {
                    .MitFertigungsauftragBeenden = False,
                    .MitUnterbaugruppenFertigmelden = False
                }

                ' Material handling is set from raw enum numbers, with material booked
                ' automatically during execution.
                kvp.Value.GesamtRm.Config.MaterialEntnahmeArt = CType(0, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.MaterialEntnahmeArten)
                kvp.Value.GesamtRm.Config.MaterialZeitBuchungsArt = CType(0, Renlarex.OfficeLine.Pps.RueckmeldungEngine.GesamtRueckmeldung.MaterialZeitBuchungsArten)
                kvp.Value.GesamtRm.Config.MaterialZugangArt = CType(2, Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung.MaterialZugangArten)
                kvp.Value.GesamtRm.Config.AutomatischBuchenMaterial = True
                ' the storage place the group's references gathered is the completion's place (034 books the receipt there)
                kvp.Value.GesamtRm.Lagerplaetze = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection() From {
                    {kvp.Value.LagerPos, OfficeLine.Integration.LagerIntegration.Lagerplatz2Lagerkennung(Man, kvp.Value.LagerPos.PlatzHandle)}}
                ' Prepared with the merged quantity of all references in the group; Save later
                ' picks the type 6 confirmation of this order to attach the pallets to.
                kvp.Value.GesamtRm.Prepare(fa, kvp.Value.LagerPos.Menge, Nothing, Nothing)
            Next
            OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs())


            Save(rmGroup)

            ' Success needs zero errors, and in automatic mode also zero warnings. Automatic with
            ' one warning and no errors gives False; manual with one warning gives True.
            verarbeitungErfolgt = (Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0

            ' Prepare Paletten
            If verarbeitungErfolgt Then
                PrintPalettenPrepare()
            End If
        Catch ex As Exception
            ' Any exception, including one rethrown by Save after its rollback, is recorded on the
            ' MDE document with error number 25020.
            verarbeitungErfolgt = False
            MdeBeleg.Errors.AppendError(25020, ex.Message)
        Finally
            ' Runs on success and failure alike, so every run leaves a protocol entry and an
            ' updated document status.
            MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0D, 0D, 0, 0, 0, MdeBeleg.Belegdatum, 0, "0", Errors.GetDescriptionSummary())
            MdeProtokoll.Save()

            UpdateBelegStatus(verarbeitungErfolgt, 0, "")

            SaveBelegStatus()

            OnMeterRemove(New System.EventArgs())
        End Try

    End Sub

    Private Sub Save(ByVal rmGroup As GesamtRmGroup)
        ' The flag stays True until the commit succeeds, so any exception in between rolls the
        ' transaction back in Finally and is rethrown to Execute.
        Dim rollback As Boolean
        Dim palDataProvider As OfficeLine.Integration.Paletten.IPalettenDataProvider = Nothing
        Try
            Man.MainDevice.GenericConnection.BeginTransaction()
            rollback = True

            Dim palMgr = CType(PalettenManager, RVB.Paletten.PalettenManager)

            ' Every picking document loses its identifier and its in-stock flag before the pallet
            ' manager's before-step runs.
            For Each kBeleg As KomBeleg In palMgr.KommBelegManager.KomBelege
                CType(kBeleg, KomBeleg).BelegKennzeichen = ""
                CType(kBeleg, KomBeleg).ResultPalette.IstInBestand = False
            Next

            palMgr.ExecuteBeforeOL()
            palMgr.IgnoreGARRITIX = True

            palDataProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()
            For Each rm In _reuckmeldungen2Delete
                ' Each queued confirmation gets the stock effect of its own type, has its pallets
                ' extracted from last to first and is deleted; a failed delete throws and rolls
                ' everything back.
                SetLagerWirkungInBehaviorConfig(rm.RueckmeldungTyp)
                RVB.Paletten.BasicFunctions.SetPalettenManager2Rueckmeldung(palMgr, rm)
                Dim paletten = RVB.Paletten.PalettenDataProvider.GetPaletten(Man, rm)
                For iCount = paletten.Count - 1 To 0 Step -1
                    Dim pal = paletten.Item(iCount)
                    palMgr.ExtractPalette(pal.Versandeinheit, pal.Belegjahr, rm)
                Next
                RVB.Paletten.BasicFunctions.SetPalettenManager2Rueckmeldung(palMgr, rm)
                If Not rm.Delete(False, False) Then Throw New Renlarex.OfficeLine.Shared.OfficeLineException(rm.Errors.GetDescriptionSummary())
            Next

            ' The after-step closes the deletion phase before any new confirmation is booked.
            palMgr.ExecuteAfterOL()


            For Each groupitem In rmGroup.Groups.Values
                ' groups speichern
                Dim rueckmeldung = groupitem.GesamtRm.Rueckmeldungen.FirstOrDefault(Function(rm) rm.BelegHandle = groupitem.GesamtRm.FaBeleg.BelegHandle And rm.RueckmeldungTyp = 6)


                SetLagerWirkungInBehaviorConfig(rueckmeldung.RueckmeldungTyp)

                ' pallets inkl. lagerpos hinzufügen
                For Each pc As RVB.Paletten.PalettePosition In groupitem.PalettePositionen
                    ' Each pallet is added with its storage position and linked to the
                    ' confirmation; Meldung is overwritten per pallet, so the last pallet's unit
                    ' and year remain.
                    palMgr.AddPalette(pc, pc.ToLagerPosition(), Nothing, Nothing, rueckmeldung)
                    rueckmeldung.Meldung = String.Format("Versandeinheit: {0}", String.Format("{0}:{1}", pc.Versandeinheit, pc.Belegjahr))
                    AddChargeToRueckmeldung(rueckmeldung, pc.Chargen)
                    '31.10.2013 D680-7482 I786-6081
                    RVB.Paletten.BasicFunctions.SetPalettenManager2Rueckmeldung(palMgr, rueckmeldung)
                Next

                ' IgnoreGARRITIX is True only while the confirmation itself is executed.
                palMgr.ExecuteBeforeOL()
                palMgr.IgnoreGARRITIX = True
                groupitem.GesamtRm.Execute()
                palMgr.IgnoreGARRITIX = False

                ' Errors from the before and after steps are copied into Errors instead of
                ' throwing, so the transaction still commits and Execute's success check reports
                ' them.
                If Not palMgr.ExecuteBeforeOL() Then
                    palMgr.Errors.CopyTo(Errors)
                End If
                If Not palMgr.ExecuteAfterOL() Then
                    palMgr.Errors.CopyTo(Errors)
                End If

            Next

            ' Committed only after every group has been executed, so deletions and all new
            ' confirmations succeed or fail together.
            Man.MainDevice.GenericConnection.CommitTransaction()
            rollback = False

        Catch ex As Exception
            Throw

        Finally
            If rollback Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
            End If
        End Try
    End Sub

    Private Sub AddChargeToRueckmeldung(ByVal fm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung, ByVal chargen As OfficeLine.Integration.ChargenCollection)
        ' With an empty charge collection the confirmation is left untouched.
        If chargen.Count > 0 Then
            ' lagerplatzpositionen setzen
            If fm.Lagerplaetze Is Nothing Then
                ' When the confirmation has no storage positions yet, a single one is built from
                ' its storage place with the good quantity as both quantity and base quantity.
                fm.Lagerplaetze = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection() From {
                    {New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition() With {.PlatzHandle = fm.LagerplatzHandle, .Kurzbezeichnung = OfficeLine.Integration.LagerIntegration.Lagerplatz2Lagerkennung(Man, fm.LagerplatzHandle), .Menge = fm.MengeGut, .MengeBasis = fm.MengeGut},
                    OfficeLine.Integration.LagerIntegration.Lagerplatz2Lagerkennung(Man, fm.LagerplatzHandle)}
                }
            End If

            For Each lp As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition In fm.Lagerplaetze

                ' Positions with a base quantity of zero or less receive no charges.
                If lp.MengeBasis <= 0D Then
                    Continue For
                End If
                ' The collection is replaced, so every qualifying position gets the full charge
                ' list with each charge's own quantity rather than a split by position.
                lp.ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection()

                For Each ch As OfficeLine.Integration.Charge In chargen
                    lp.ChargenCollection.Add(New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag() With {.Charge = CType(ch, Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag).Charge, .Menge = CType(ch, Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag).Menge})
                Next
            Next
        End If
    End Sub

    Private Sub CreateCharge(ByVal mdePosRef As MdePositionReferenz)
        ' Runs only when the document type enables charge creation.
        If _createCharge Then
            MdeChargenFunctions.CreateCharge(Man, mdePosRef)
        End If
    End Sub

    Private Sub CreatePalette(ByVal mdePosRef As MdePositionReferenz)
        If _createPalette Then

            ' 05.06.2017 D750-3336: Nur anlegen, wenn wir wissen wo hin!
            If PalettenManager Is Nothing Then
                Return
            End If

            ' Only positions of the dense item type that have no pallet yet get a new one.
            If mdePosRef.Parent.lPosType = OfficeLine.Wawi.MDE.MdeEnum.aoMdePositionsTypen.ArtikelDicht AndAlso mdePosRef.MdePosRefPaletten.Count <= 0 Then
                ' Clearing the destination pallet means the current picking document's result
                ' palette receives the storage place, order number (same -1 rule as in Execute)
                ' and creator set below.
                PalettenManager.KommBelegManager.SetDestinationPalette(Nothing)
                PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.LagerplatzID = mdePosRef.Parent.LagerplatzID
                PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.ProdAuftragNummer = CInt(IIf(MdeBeleg.FaBelID = -1, mdePosRef.ReferenzBelId, MdeBeleg.FaBelID))
                PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.HergestelltVonBenutzer = OfficeLine.Integration.BasicFunctions.Mitarbeiternummer(Man, MdeBeleg.MdeErfasser)
                '12.06.2015 D680-10897 kein update von packmittelhandle sondern von IstInBestand
                PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.IstInBestand = False
                '13.06.2019 P710-6849
                PalettenManager.KommBelegManager.CurrentKomBeleg.BelegKennzeichen = ""

                ' The item is added with the position's storage place as both source and target;
                ' the created target pallet position is used further down.
                Dim palP = CType(PalettenManager.KommBelegManager.AddPosition(mdePosRef.Parent.Artikelnummer, mdePosRef.Parent.AuspraegungID, mdePosRef.Menge, mdePosRef.Parent.Mengeneinheit, CType(CInt(mdePosRef.Parent.MengeArt), Renlarex.OfficeLine.Engine.ArtikelMengenart), mdePosRef.MengeBasis, New OfficeLine.Integration.ChargenCollection(mdePosRef.Chargen), mdePosRef.Seriennummern, Nothing, mdePosRef.Parent.LagerplatzID, mdePosRef.Parent.LagerplatzID, Nothing).ZielPalettePosition, RVB.Paletten.PalettePosition)

                '22.05.2018 K845-1419 
                Dim referenz = mdePosRef.AddMdePositionPalette(palP.Versandeinheit, palP.Belegjahr)
                referenz.PalettePosition = palP

                '31.08.2018 D850-4446
                ZielPaletten.Add(PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette)
            End If
        End If
    End Sub

    '17.05.2018 K845-1419
    Private Function GetLastBatchId(ByVal mandant As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelId As Integer, ByVal versandeinheit As Long, ByVal belegjahr As Short) As Integer
        ' The query returns batch ids for the given client, order, shipping unit and year, newest
        ' confirmation id first; only the first row is read.
        Dim sb = New System.Text.StringBuilder()
        sb.Append("select ru.USER_BatchId from ELBELORPpsRueckmeldungen r With (readuncommitted)")
        sb.Append(" inner Join abaPpsRueckmeldungenUserFields ru with (readuncommitted)")
        sb.Append("    on r.Mandant = ru.Mandant")
        sb.Append("    and r.RueckmeldungID = ru.RueckmeldungID")
        sb.Append(" inner Join abaPpsPaletten p with (readuncommitted)")
        sb.Append("    on p.Mandant = ru.Mandant")
        sb.Append("    and p.RueckmeldungID = ru.RueckmeldungID")
        sb.AppendFormat(" where p.Mandant = {0} and r.BelID = {1} And p.Versandeinheit = {2} And p.Belegjahr = {3} And Not ru.USER_BatchId Is null", mandant.Id, faBelId, versandeinheit, belegjahr)
        sb.Append(" order by r.RueckmeldungID desc")

        Using reader = mandant.MainDevice.GenericConnection.ExecuteReader(sb.ToString())
            If reader.Read() Then
                Return Renlarex.Core.Tools.ConversionHelper.ToInt32(reader("USER_BatchId"))
            End If
        End Using

        ' Reached when no row matches, which Execute treats as no batch.
        Return 0
    End Function

    Private Sub SetLagerWirkungInBehaviorConfig(ByVal rueckmeldungsTyp As Short)
        ' Without a pallet manager there is no behaviour configuration to set.
        If PalettenManager Is Nothing Then
            Return
        End If

        ' Types 6 and 7 reduce stock and type 2 raises it; any other type leaves the previous
        ' setting in place.
        Select Case rueckmeldungsTyp
            Case 6
                PalettenManager.BehaviorConfig.LagerWirkung = OfficeLine.Integration.Paletten.PalettenEnum.PalLagerWirkung.aoPalVerringerBestand
            Case 7
                PalettenManager.BehaviorConfig.LagerWirkung = OfficeLine.Integration.Paletten.PalettenEnum.PalLagerWirkung.aoPalVerringerBestand
            Case 2
                PalettenManager.BehaviorConfig.LagerWirkung = OfficeLine.Integration.Paletten.PalettenEnum.PalLagerWirkung.aoPalErhoeheBestand
        End Select
    End Sub

    ''' <summary>
    ''' Collects everything for one production order: the merged storage position, the pallet
    ''' positions and the confirmation built from them.
    ''' </summary>
    Private Class GesamtRMGroupItem
        Public GesamtRm As belnetor.Sage100.Integration.Pps.GesamtFm

        Public Property LagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
            Get
                ' Created on first access with empty charge and serial number collections, so the
                ' first Merge in Execute has a target.
                If _lagerPos Is Nothing Then
                    _lagerPos = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition() With {
                        .ChargenCollection = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection(),
                        .SeriennummernEintraege = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection()
                    }
                End If
                Return _lagerPos
            End Get
            Set(value As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)
                _lagerPos = value
            End Set
        End Property

        Public ReadOnly Property PalettePositionen As List(Of OfficeLine.Integration.Paletten.IPalettePosition)
            Get
                ' Created on first access, so Execute can add pallet positions without checking
                ' for Nothing.
                If _palettePosList Is Nothing Then
                    _palettePosList = New List(Of OfficeLine.Integration.Paletten.IPalettePosition)()
                End If
                Return _palettePosList
            End Get
        End Property

        Private _lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
        Private _palettePosList As List(Of OfficeLine.Integration.Paletten.IPalettePosition)
    End Class

    ''' <summary>
    ''' Maps an order id to its group item; a dictionary keeps one item per order.
    ''' </summary>
    Private Class GesamtRmGroup
        Public ReadOnly Property Groups As System.Collections.Generic.Dictionary(Of Integer, PpsGesamtRueckmeldung.GesamtRMGroupItem)
            Get
                If _groups Is Nothing Then
                    _groups = New System.Collections.Generic.Dictionary(Of Integer, PpsGesamtRueckmeldung.GesamtRMGroupItem)()
                End If
                Return _groups
            End Get
        End Property

        Private _groups As System.Collections.Generic.Dictionary(Of Integer, PpsGesamtRueckmeldung.GesamtRMGroupItem)

        Public Sub New()
            _groups = New System.Collections.Generic.Dictionary(Of Integer, PpsGesamtRueckmeldung.GesamtRMGroupItem)()
        End Sub

        Public Function GetGroup(ByVal key As Integer, ByVal builder As PpsGesamtRueckmeldung) As PpsGesamtRueckmeldung.GesamtRMGroupItem
            ' Returns the existing item for the key or adds a new empty one, so repeated
            ' references to the same order accumulate in a single group.
            If Groups.ContainsKey(key) Then
                Return Groups(key)
            Else
                Dim item = New PpsGesamtRueckmeldung.GesamtRMGroupItem()
                Groups.Add(key, item)
                Return item
            End If
        End Function
    End Class
End Class
