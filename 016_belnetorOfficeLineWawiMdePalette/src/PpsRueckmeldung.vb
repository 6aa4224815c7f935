' Turns an MDE document into production feedback bookings (Rueckmeldungen) against the production
' order in FaBelID, and can also create batches and pallets. Initialize reads its settings from
' the Command string of the matching abaMdeBelegarten row and loads the production order. Execute
' then creates one feedback for each reference of each article position, links it as
' ZielPpsRueckmeldung and collects it in _rueckmeldungen. Save books all of them in one connection
' transaction, linking pallet positions to their feedbacks first. The protocol entry and document
' status are always written in Execute's Finally block, even after an exception.
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration

Imports Renlarex.Core.Collections
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports BasicFunctions = belnetor.OfficeLine.Integration.BasicFunctions

''' <summary>
''' Works through members it inherits from MdeBuildBaseCore, such as Man, MdeBeleg, Errors,
''' PalettenManager and ZielPaletten.
''' </summary>
Public Class PpsRueckmeldung
    Inherits MdeBuildBaseCore

    ''' <summary>
    ''' Holds every feedback CreateRueckmeldung builds, including the extra type-2 ones from Save.
    ''' Save saves them in list order, and the protocol entry records their count.
    ''' </summary>
    Private _rueckmeldungen As List(Of Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)
    ''' <summary>
    ''' ValidateConfig accepts only 7, 2 or 6. The value 6 also enables SetLagerplatzId and
    ''' CreateCharge.
    ''' </summary>
    Private _rueckmeldungsTyp As Short
    Private _createPalette As Boolean
    ''' <summary>
    ''' Batch creation is on for any value above zero and off for zero or a negative value.
    ''' </summary>
    Private _createCharge As Short
    ''' <summary>
    ''' When True, Save first books the quantity off a target pallet that is already in stock, then
    ''' books it back on.
    ''' </summary>
    Private _resetPalMenge As Boolean
    ''' <summary>
    ''' Template whose MDE-* parameters are filled in separately for each reference.
    ''' </summary>
    Private _zusatzText As String
    ''' <summary>
    ''' Stays Nothing when FaBelID is not positive, and SetLagerplatzId then changes nothing.
    ''' </summary>
    Private _fabeleg As Renlarex.OfficeLine.Data.Entities.Main.PpsFaBelegeItem

#Region "MdeBeleg"

    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant,
        ByVal belegjahr As Short,
        ByVal mdeBeleg As MdeBeleg,
        ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo,
        ByVal autoVerarbeiten As Boolean) As Boolean

        ' The base result is returned unchanged, and the fields below are set even when it is
        ' False.
        Dim result As Boolean = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        ' A new list on each Initialize call, so feedbacks from an earlier document are never
        ' saved again.
        _rueckmeldungen = New List(Of Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung)

        ' Reads the Command column of the row whose Kennzeichen equals the document's code, quoted
        ' through ToSqlString.
        Dim params As String = Renlarex.Core.Tools.ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten",
                $"Kennzeichen = {Renlarex.Core.Tools.SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen)}"))

        _rueckmeldungsTyp = Renlarex.Core.Tools.ConversionHelper.ToInt16(Renlarex.Core.Tools.Expression.GetParameter(params, "RueckmeldungsTyp"))
        _createPalette = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Renlarex.Core.Tools.Expression.GetParameter(params, "CreatePalette"))
        _createCharge = Renlarex.Core.Tools.ConversionHelper.ToInt16(Renlarex.Core.Tools.Expression.GetParameter(params, "CreateCharge"))
        _resetPalMenge = Renlarex.Core.Tools.ConversionHelper.ToBoolean(Renlarex.Core.Tools.Expression.GetParameter(params, "ResetPalMenge"))
        _zusatzText = Renlarex.Core.Tools.ConversionHelper.ToString(Renlarex.Core.Tools.Expression.GetParameter(params, "ZusatzText"))

        ' An order ID of zero or below loads no order.
        If (mdeBeleg.FaBelID > 0) Then
            _fabeleg = man.MainDevice.Entities.PpsFaBelege.GetItem(mdeBeleg.FaBelID, man.Id)
        End If

        Return result
    End Function

#End Region

#Region "Execute"

    Public Overrides Sub Execute()
        Dim ok As Boolean
        Try

            ' The meter gets five steps, and Execute sends three updates.
            OnMeterInit(New Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs("Beleg verarbeiten...", 5))

            MdeBelegVorbereiten()
            ' LagerWirkung must be set before ValidateConfig, because ValidateConfig checks it
            ' when CreatePalette is on.
            SetLagerWirkungInBehaviorConfig()
            ValidateConfig()

            OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs())

            'Rückmeldungen berechnen und anlegen
            For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionen
                ' Only article positions are processed, and Save skips the others the same way.
                If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.aoMdePosTypArtikel Then
                    Continue For
                End If

                ' Runs before the references so that CreatePalette uses the location it sets.
                SetLagerplatzId(mdePos)

                For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                    ' The batch is created first, so the feedback and pallet built next see it.
                    ' setRef True links the feedback as ZielPpsRueckmeldung, which Save needs.
                    CreateCharge(mdePosRef)
                    CreateRueckmeldung(mdePosRef, mdePosRef.ToLagerPositionWithArtikelnummer(), _rueckmeldungsTyp, True)
                    CreatePalette(mdePosRef)
                Next

            Next

            ' Errors from creating feedbacks do not stop Save. They reach the result through
            ' NumberOfErrors.
            If Errors.Count > 0 Then
                Errors.CopyTo(MdeBeleg.Errors)
            End If

            OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs())

            ok = Save()

            If (ok) Then
                ' Pallets are only prepared for printing after Save returned True.
                PrintPalettenPrepare()
            End If

        Catch ex As Exception
            ok = False
            ' The exception is logged into the document errors and not rethrown, so the Finally
            ' block still writes the protocol entry and status.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, MdeBeleg.Errors)
        Finally
            OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs())

            ' The feedback count is logged, and FaBelID is passed both as a number and as text.
            MdeProtokoll.AddItem(MdeBeleg,
                                String.Empty,
                                0D,
                                0D,
                                _rueckmeldungen.Count,
                                0,
                                0S,
                                MdeBeleg.Belegdatum,
                                MdeBeleg.FaBelID,
                                CStr(MdeBeleg.FaBelID),
                                Errors.GetDescriptionSummary())

            MdeProtokoll.Save()

            ' ok is still False when an exception came before it was set, so the document is
            ' marked as failed.
            UpdateBelegStatus(ok, 0, "")
            SaveBelegStatus()
            OnMeterRemove(New EventArgs())
        End Try


    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Returns False when a type-2 feedback cannot be created or a feedback fails to save. In both
    ''' cases Finally rolls back everything booked so far.
    ''' </summary>
    Private Function Save() As Boolean
        Dim startTransaction As Boolean
        Try
            Man.MainDevice.GenericConnection.BeginTransaction()

            ' Set only after BeginTransaction succeeded and cleared after the commit, so Finally
            ' rolls back only an open transaction.
            startTransaction = True

            Dim palProv As IPalettenDataProvider = Nothing

            If (PalettenManager IsNot Nothing) Then

                If (PalettenManager IsNot Nothing) Then
                    ' Clears the document code and the in-stock flag of each result palette before
                    ' ExecuteBeforeOL.
                    For Each Komb As KomBeleg In PalettenManager.KommBelegManager.KomBelege
                        Komb.BelegKennzeichen = ""
                        Komb.ResultPalette.IstInBestand = False
                    Next
                End If

                PalettenManager.ExecuteBeforeOL()
                PalettenManager.IgnoreGARRITIX = True
                ' The provider exists only when a pallet manager does, and it is used later only
                ' under the same condition.
                palProv = PalettenIntegrationFactory.CreatePalettenDataProvider()
            End If

            'Palette ok machen aber bevor wird eine rm vorgeschaltet um den gleichen bestand zu machen


            BeforeOLSave()

            For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionen
                If mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.aoMdePosTypArtikel Then
                    Continue For
                End If

                For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
                    ' References without a linked feedback, because GetRueckmeldung returned
                    ' Nothing, get no pallet booking.
                    If mdePosRef.ZielPpsRueckmeldung Is Nothing Then
                        Continue For
                    End If

                    If mdePosRef.MdePosRefPaletten.Count > 0 And PalettenManager IsNot Nothing Then

                        Dim zielpalpos As belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettePosition
                        ' Only the first pallet of the reference is used.
                        zielpalpos = CType(mdePosRef.MdePosRefPaletten(0).PalettePosition, belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettePosition)

                        If (_resetPalMenge) Then
                            ' Example: with ResetPalMenge on, the pallet in stock and LagerWirkung
                            ' Einlagern, a type-2 feedback is built at the pallet's own location.
                            ' The pallet is added under Auslagern, then Einlagern is restored
                            ' before the regular add below. setRef False keeps ZielPpsRueckmeldung
                            ' on the main feedback.
                            If (zielpalpos.ParentPalette.IstInBestand And PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Einlagern) Then

                                Dim rueckmeldung = CreateRueckmeldung(mdePosRef, zielpalpos.ToLagerPosition(), 2, False)
                                If rueckmeldung Is Nothing Then
                                    ' Leaving here with the transaction open lets Finally roll it
                                    ' back.
                                    Return False
                                End If
                                PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Auslagern
                                PalettenManager.AddPalette(zielpalpos, zielpalpos.ToLagerPosition(), Nothing, Nothing, rueckmeldung)

                                rueckmeldung.Meldung = $"{MdeBasicFunctions.MdeReplaceBezVersandeinheit(Man, "$PaletteLang$")}: {$"{zielpalpos.Versandeinheit}:{zielpalpos.Belegjahr}"}"
                                PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Einlagern

                            End If
                        End If

                        ' Books onto the reference's own location.
                        PalettenManager.AddPalette(zielpalpos, mdePosRef.ToLagerPos(), Nothing, Nothing,
                                                    mdePosRef.ZielPpsRueckmeldung)  'nicht den alternativen Lagerplatz nehmen


                        Dim Zusatztext As String = $"{MdeBasicFunctions.MdeReplaceBezVersandeinheit(Man, "$PaletteLang$")}: {$"{zielpalpos.Versandeinheit}:{zielpalpos.Belegjahr}"}"

                        mdePosRef.ZielPpsRueckmeldung.Meldung = Zusatztext

                    End If
                Next
            Next

            'Rückmeldungen speichern
            For Each rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung In _rueckmeldungen
                ' The pallet manager is attached to each feedback before that feedback is saved.
                PalettenIntegrationFactory.SetPalettenManager(Me.PalettenManager, rm)

                ' The first failed save stops the loop. Its errors are copied and the transaction
                ' is rolled back.
                If Not rm.Save(False, True, False) Then
                    rm.Errors.CopyTo(Errors)
                    Return False
                End If
            Next

            If PalettenManager IsNot Nothing Then

                For Each rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung In _rueckmeldungen
                    ' Pallets are saved for each feedback only after every feedback saved.
                    palProv.Save(Man, palProv.GetPaletten(Man, rm), rm)
                Next

                palProv = Nothing
                PalettenManager.ExecuteAfterOL()
            End If

            Man.MainDevice.GenericConnection.CommitTransaction()

            startTransaction = False

            ' The transaction is already committed, so a False result changes only the
            ' document status, not the bookings. Example: 0 errors gives True, unless
            ' AutoVerarbeiten is set and there are warnings.
            Dim ok As Boolean = ((Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0)

            Return ok

        Catch ex As Exception
            ' Rethrown after Finally rolls back. Execute catches it and marks the document as
            ' failed.
            Throw
        Finally
            If (startTransaction) Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                startTransaction = False
            End If
        End Try
    End Function

#End Region


#Region "CreateRueckmeldung"


    ''' <summary>
    ''' Returns Nothing when GetRueckmeldung does, and then nothing is added to the list or linked.
    ''' </summary>
    Private Function CreateRueckmeldung(ByVal mdePosRef As MdePositionReferenz, ByVal lagerpos As LagerPositionWithArtikel, ByVal rmTyp As Short, ByVal setRef As Boolean) As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung


        Dim rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung =
            Integration.PPSIntegration.GetRueckmeldung(Man, MdeBeleg.FaBelID, rmTyp, lagerpos, Errors)

        If rm Is Nothing Then
            Return Nothing
        End If

        ' A capture time that is not a valid date falls back to the document date, Belegdatum, for
        ' start and end alike.
        If (Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(mdePosRef.Parent.MdeErfassungBeginn)) Then
            rm.DatumZeitStart = mdePosRef.Parent.MdeErfassungBeginn
        Else
            rm.DatumZeitStart = mdePosRef.Parent.Parent.Belegdatum
        End If

        If (Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(mdePosRef.Parent.MdeErfassungEnde)) Then
            rm.DatumZeitEnde = mdePosRef.Parent.MdeErfassungEnde
        Else
            rm.DatumZeitEnde = mdePosRef.Parent.Parent.Belegdatum
        End If

        ' Each call starts again from the unfilled template, because SetParameter results go only
        ' into the local copy.
        Dim zT As String = _zusatzText
        zT = Renlarex.Core.Tools.Expression.SetParameter(zT, "MDE-Session", CStr(mdePosRef.SessionId))
        zT = Renlarex.Core.Tools.Expression.SetParameter(zT, "MDE-MachineID", mdePosRef.MachineID)
        zT = Renlarex.Core.Tools.Expression.SetParameter(zT, "MDE-BelegID", CStr(mdePosRef.MdeBelID))
        zT = Renlarex.Core.Tools.Expression.SetParameter(zT, "MDE-BelPosID", CStr(mdePosRef.MdeBelPosId))
        zT = Renlarex.Core.Tools.Expression.SetParameter(zT, "MDE-Position", CStr(mdePosRef.Parent.PosIndex))
        zT = Renlarex.Core.Tools.Expression.SetParameter(zT, "MDE-PositionReferenz", CStr(mdePosRef.ReferenzBelPosId))
        zT = Renlarex.Core.Tools.Expression.SetParameter(zT, "MDE-PositionReferenzSt",
                                                       CStr(mdePosRef.ReferenzBelPosStId))

        rm.Zusatztext = zT

        ' The feedback is added to the list even when setRef is False, so the reset feedbacks from
        ' Save are saved too.
        If (setRef) Then
            mdePosRef.ZielPpsRueckmeldung = rm
        End If
        _rueckmeldungen.Add(rm)

        Return rm
    End Function

#End Region

#Region "CreatePalette"

    ''' <summary>
    ''' Does nothing when pallet creation is off, there is no pallet manager, the position is not an
    ''' article, or the reference already has a pallet.
    ''' </summary>
    Private Sub CreatePalette(ByVal mdePosRef As MdePositionReferenz)

        If Not _createPalette Then
            Return
        End If

        If PalettenManager Is Nothing Then
            Return
        End If

        If mdePosRef.Parent.lPosType <> MdeEnum.aoMdePositionsTypen.aoMdePosTypArtikel Then
            Return
        End If

        If (mdePosRef.MdePosRefPaletten.Count > 0) Then
            Return
        End If

        ' The result palette of the current document is configured after this call and before the
        ' position is added.
        PalettenManager.KommBelegManager.SetDestinationPalette(Nothing)

        PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.LagerplatzID = mdePosRef.Parent.LagerplatzID

        PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette.HergestelltVonBenutzer =
            BasicFunctions.Mitarbeiternummer(Man, mdePosRef.Parent.Parent.MdeErfasser)


        ' MengeArt is converted through Integer to ArtikelMengenart, and the position's location
        ' is passed both as source and as target.
        Dim palPos As PalettePosition = CType(PalettenManager.KommBelegManager.AddPosition(mdePosRef.Parent.Artikelnummer,
                                                                        mdePosRef.Parent.AuspraegungID,
                                                                        mdePosRef.Menge, mdePosRef.Parent.Mengeneinheit,
                                                                        CType(CInt(mdePosRef.Parent.MengeArt), Renlarex.OfficeLine.Engine.ArtikelMengenart),
                                                                        mdePosRef.MengeBasis,
                                                                        New ChargenCollection(mdePosRef.Chargen),
                                                                        mdePosRef.Seriennummern, Nothing,
                                                                        mdePosRef.Parent.LagerplatzID,
                                                                        mdePosRef.Parent.LagerplatzID,
                                                                        Nothing).ZielPalettePosition,
                                                                        PalettePosition)

        'Palette
        Dim mdePosRefPal As MdePositionRefPal = mdePosRef.AddMdePositionPalette(palPos.Versandeinheit,
                                                                                palPos.Belegjahr)

        ' This link lets Save find the pallet position through MdePosRefPaletten(0).
        mdePosRefPal.PalettePosition = palPos

        ' Collects the new palette together with the other target palettes of this run.
        ZielPaletten.Add(PalettenManager.KommBelegManager.CurrentKomBeleg.ResultPalette)

    End Sub
#End Region

#Region "ValidateConfig"

    ''' <summary>
    ''' The ArgumentException is caught in Execute, so nothing is booked. Example: type 2 sets
    ''' Auslagern, so with a pallet manager present CreatePalette must be off.
    ''' </summary>
    Private Sub ValidateConfig()
        Dim erlaubteTypen As Integer() = {7, 2, 6}

        If Not erlaubteTypen.Contains(_rueckmeldungsTyp) Then
            Throw New ArgumentException("RueckmeldungsTyp parameter In Command")
        End If

        If PalettenManager IsNot Nothing Then
            If _createPalette And PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Auslagern Then
                Throw New ArgumentException("CreatePalette is not supported by Entnahme")
            End If
        End If
    End Sub
#End Region


#Region "SetLagerplatzID"

    ''' <summary>
    ''' Only for type 6 with a loaded order is the position's location replaced by the order's
    ''' PlatzIDValue.
    ''' </summary>
    Private Sub SetLagerplatzId(ByVal mdePos As MdeBelegPosition)

        If (_fabeleg Is Nothing) Then
            Exit Sub
        End If
        If (_rueckmeldungsTyp <> 6) Then
            Exit Sub
        End If
        mdePos.LagerplatzID = _fabeleg.PlatzIDValue
    End Sub

#End Region


#Region "CreateCharge"

    Private Sub CreateCharge(ByVal mdePosRef As MdePositionReferenz)

        If (_createCharge <= 0) Then Return
        If (_rueckmeldungsTyp <> 6) Then
            Return
        End If

        ' Existing batches of the reference are cleared before a new one is created.
        mdePosRef.MdePosRefChargen.Clear()

        MdeChargenFunctions.CreateCharge(Man, mdePosRef)

    End Sub

#End Region


#Region "Paletten"

    ''' <summary>
    ''' Types other than 6, 7 and 2 leave LagerWirkung unchanged, and ValidateConfig rejects them.
    ''' </summary>
    Private Sub SetLagerWirkungInBehaviorConfig()
        If PalettenManager Is Nothing Then
            Exit Sub
        End If

        Select Case _rueckmeldungsTyp
            Case 6 'Einlagern
                PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Einlagern
            Case 7
                PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Einlagern
            Case 2
                PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Auslagern
        End Select
    End Sub


#End Region


End Class
