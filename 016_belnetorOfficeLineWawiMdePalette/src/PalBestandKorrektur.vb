' Corrects pallet stock from an MDE document. For each pallet referenced by a LagerUmlag position,
' it books the pallet's current stock out and the counted quantity back in. Initialize reads the
' booking document types from the Command parameters of the MDE document type and builds the
' PalettenManager. Execute first collects all bookings through synchPaletteBestand, then saves
' them in one database transaction under a single LagerJob. The transaction is committed only when
' the run counts as successful and is rolled back otherwise; the protocol and document status are
' written in every case.
Option Explicit On
Option Strict On

Imports System
Imports belnetor.OfficeLine.Wawi.MDE
Imports Renlarex.Core
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports BasicFunctions = belnetor.OfficeLine.Integration.BasicFunctions
Imports Tools = Renlarex.Core.Tools

Public Class PalBestandKorrektur
    Inherits belnetor.OfficeLine.Wawi.MDE.MdeBuildBaseCore


    Public Overrides Function Initialize(man As Mandant, belegjahr As Short, mdeBeleg As MdeBeleg, errors As ApplicationStateInfo, autoVerarbeiten As Boolean) As Boolean

        Initialize = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        Dim GenericConnection As GenericDataConnection = man.MainDevice.GenericConnection
        Dim strBelegArt As String = _
            Tools.ConversionHelper.ToString(GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", _
                String.Format("Kennzeichen = {0}", Tools.SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))))

        ' synchPaletteBestand fills this list; Execute saves its entries later, inside the
        ' transaction.
        _lagerbuchungen = New List(Of belnetorLagerplatzBuchung)

        ' The behaviour configuration is created for the Palletted event and this document's
        ' Kennzeichen. synchPaletteBestand later switches its LagerWirkung between withdrawal and
        ' addition.
        _palManager = New PalettenManager(man, _
                                                BehaviourConfigurationDataProvider.Create(man, TrackingEventType.Palletted, mdeBeleg.MdeBelegKennzeichen, Me.Errors, ""), _
                                                TrackingEventType.Palletted, _
                                                mdeBeleg.MdeBelegKennzeichen, mdeBeleg.MdeBelID, _
                                                mdeBeleg.MachineID, autoVerarbeiten)

        ' A missing or blank BelegArtLagerEntnahme falls back to EM; BelegArtLagerzugang below
        ' falls back to ZM in the same way.
        _belArtEntnahme = Tools.ConversionHelper.ToString(Tools.Expression.GetParameter(strBelegArt, "BelegArtLagerEntnahme"))
        If String.IsNullOrWhiteSpace(_belArtEntnahme) Then
            _belArtEntnahme = "EM"
        End If

        _belArtZugang = Tools.ConversionHelper.ToString(Tools.Expression.GetParameter(strBelegArt, "BelegArtLagerzugang"))
        If String.IsNullOrWhiteSpace(_belArtZugang) Then
            _belArtZugang = "ZM"
        End If

        ' In manual mode, bookings that return a warning status are still accepted. In automatic
        ' mode, such a booking is treated as an error in Execute.
        Me.TrotzWarnungSpeichern = Not Me.AutoVerarbeiten
    End Function

    Public Overrides Sub Execute()


        Dim bOkay As Boolean = False
        Dim bMustRollback As Boolean = False
        Dim lagerjob As LagerJob
        Dim lFehler As Integer = 0
        Dim lWarnung As Integer = 0

        Try

            ' Three meter steps are reserved per position. Each position advances the meter once
            ' in the first loop, and each booking once in the second.
            OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", Me.MdeBeleg.MdePositionenAll.Count * 3))


            For a As Integer = 0 To Me.MdeBeleg.MdePositionenAll.Count - 1

                Dim Position As MdeBelegPosition = Me.MdeBeleg.MdePositionenAll(a)


                If Not Position.lPosType = MdeEnum.aoMdePositionsTypen.LagerUmlag Then
                    OnMeterUpdate(New TaskMeterUpdateEventArgs())

                    Continue For

                End If

                For Each Referenz As MdePositionReferenz In Position.MdePosReferenzen

                    For Each ReferenzPalette As MdePositionRefPal In Referenz.MdePosRefPaletten

                        ' A pallet with more than one line throws here, before the transaction is
                        ' opened. The catch block then records the message, and there is nothing
                        ' to roll back.
                        synchPaletteBestand(ReferenzPalette)

                    Next
                Next

                OnMeterUpdate(New TaskMeterUpdateEventArgs())

            Next

            _palManager.IgnoreGARRITIX = True

            Me.Man.MainDevice.GenericConnection.BeginTransaction()
            ' From here on, any exit that does not reach the commit rolls back; both the catch
            ' block and the Finally block check this flag.
            bMustRollback = True

            ' The job is saved before any booking so that its handle can be stamped on each
            ' booking as belnetorLagerJobID.
            lagerjob = getLagerJob()

            For Each lagerplatzBuchung As belnetorLagerplatzBuchung In _lagerbuchungen
                lagerplatzBuchung.Message = New Message

                AddHandler lagerplatzBuchung.Message.MessageBox, AddressOf Me.Message_MessageBox

                lagerplatzBuchung.GarritixProperties.IntegerValues("belnetorLagerJobID") = CInt(lagerjob.JobHandle)

                Dim erfolgreich As Boolean = lagerplatzBuchung.Save(lagerplatzBuchung.HerkunftsLagerPlatz, _
                                                                    lagerplatzBuchung.ZielLagerPlatz, _
                                                                    lagerjob, _
                                                                    Me.TrotzWarnungSpeichern, False, True, True, False)

                Dim bReturn As Boolean = False

                ' A save with Status 0 is accepted. A save with a nonzero Status is accepted only
                ' when TrotzWarnungSpeichern is set. A failed save always sets bReturn. Example:
                ' in automatic mode a booking saved with Status 1 sets bReturn, so its texts
                ' become errors and the run is rolled back; in manual mode the same booking only
                ' adds warnings.
                Select Case True
                    Case erfolgreich And lagerplatzBuchung.Status = 0

                    Case erfolgreich And lagerplatzBuchung.Status <> 0
                        If Me.TrotzWarnungSpeichern Then

                        Else
                            bReturn = True
                        End If
                    Case Else
                        bReturn = True
                End Select

                ' With bReturn False, the booking's message text and error summary become
                ' warnings; with True, they become errors. Both use code 25020.
                If Not bReturn Then
                    If Not String.IsNullOrEmpty(lagerplatzBuchung.MeldungsText) Then
                        Errors.AppendWarning(25020, lagerplatzBuchung.MeldungsText)
                    End If

                    If lagerplatzBuchung.Errors.Count > 0 Then
                        Errors.AppendWarning(25020, lagerplatzBuchung.Errors.GetDescriptionSummary())
                    End If

                Else
                    If Not String.IsNullOrEmpty(lagerplatzBuchung.MeldungsText) Then
                        Errors.AppendError(25020, lagerplatzBuchung.MeldungsText)
                    End If
                    If lagerplatzBuchung.Errors.Count > 0 Then
                        Errors.AppendError(25020, lagerplatzBuchung.Errors.GetDescriptionSummary())
                    End If
                End If

                Select Case True
                    Case erfolgreich And lagerplatzBuchung.Status = 0
                        If Not bReturn Then
                            lWarnung += 1
                        Else
                            lFehler += 1
                        End If
                    Case erfolgreich And lagerplatzBuchung.Status <> 0
                        If Not bReturn AndAlso Me.TrotzWarnungSpeichern Then
                            lFehler += 1
                        Else
                            lFehler += 1
                        End If
                    Case Else
                        lFehler += 1
                End Select

                OnMeterUpdate(New TaskMeterUpdateEventArgs())

            Next


            ' This copy is taken before the pallet manager runs. Entries added to Me.Errors
            ' afterwards still affect bOkay and the protocol summary but are not in this copy.
            If Me.Errors.Count > 0 Then
                Me.Errors.CopyTo(Me.MdeBeleg.Errors)
            End If


            ' Both pallet-manager stages run inside the open transaction, after all bookings are
            ' saved and before success is decided.
            _palManager.ExecuteBeforeOL()
            _palManager.ExecuteAfterOL()


            bOkay = ((Me.AutoVerarbeiten = True) And (Me.Errors.NumberOfWarnings = 0) And (Me.Errors.NumberOfErrors = 0))
            ' Automatic mode needs zero warnings and zero errors; manual mode needs only zero
            ' errors. For example, manual mode with two warnings and no errors still commits.
            bOkay = (bOkay Or Not Me.AutoVerarbeiten) And (Me.Errors.NumberOfErrors = 0)

            ' When this fails, the commit is skipped and bMustRollback stays True, so the Finally
            ' block rolls back.
            If bOkay Then
                Me.PrintPalettenPrepare()
                Me.Man.MainDevice.GenericConnection.CommitTransaction()
                bMustRollback = False
            End If

        Catch ex As Exception
            If bMustRollback Then
                ' The flag is cleared first so that the Finally block does not roll back a second
                ' time.
                bMustRollback = False
                Me.Man.MainDevice.GenericConnection.RollbackTransaction()
            End If
            bOkay = False
            Me.MdeBeleg.Errors.AppendError(25020, ex.Message)
        Finally
            If bMustRollback Then
                Me.Man.MainDevice.GenericConnection.RollbackTransaction()
            End If

            ' Protocol and status are written after the transaction has been committed or rolled
            ' back.
            Me.MdeProtokoll.AddItem(Me.MdeBeleg, _
                  String.Empty, decimal.Zero, Decimal.Zero, 0S, 0S, 0S, _
                  Me.MdeBeleg.Belegdatum, 0S, CStr(0S), Me.Errors.GetDescriptionSummary)
            Me.MdeProtokoll.Save()

            Me.UpdateBelegStatus(bOkay, 0, String.Empty)

            Me.SaveBelegStatus()

            Me.OnMeterRemove(New EventArgs())

        End Try

    End Sub

    Private Sub synchPaletteBestand(mdePosPal As MdePositionRefPal)

        Dim palette As Palette = _palManager.GetPalette(mdePosPal.Versandeinheit, mdePosPal.Belegjahr)

        ' Only single-line pallets are accepted, because the pallet is registered with the manager
        ' through Positionen(0) alone.
        If Not palette.Positionen.Count = 1 Then
            Throw New OfficeLineException(String.Format("{0} : Mischpaletten sind nicht zulässig!", palette.ToString))
        End If

        Dim palPosition As PalettePosition = CType(palette.Positionen(0), PalettePosition)

        ' A pallet currently in stock has its full line quantity booked out with the withdrawal
        ' document type, using the pallet's LagerplatzID, and is registered with the manager as an
        ' Abgang.
        If palette.IstInBestand Then
            Dim lagerBewegung As belnetorLagerplatzBuchung = BasicFunctions.CreateLagerPlatzBuchung(Man, mdePosPal.Parent.Parent.Artikelnummer, _
                                                                                          mdePosPal.Parent.Parent.AuspraegungID, _
                                                                                          palPosition.ToLagerPosition, _
                                                                                          _belArtEntnahme, _
                                                                                          "", palette.LagerplatzID, 0)

            ' BehaviorConfig is one object shared by all pallets, so LagerWirkung is set right
            ' before each AddPalette; afterwards it keeps the last value set.
            _palManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Abgang
            _palManager.AddPalette(CType(palette.Positionen(0), PalettePosition), palPosition.ToLagerPosition, Nothing, Nothing, lagerBewegung, 0)

            _lagerbuchungen.Add(lagerBewegung)
        End If

        ' The counted quantity of the reference's parent is booked in with the addition type to
        ' the position's storage place and registered with the target place handle. Example: a
        ' pallet in stock with 40 that is counted at 25 gets a withdrawal of 40 and an addition of
        ' 25. Counted at 0, it gets only the withdrawal; if it is not in stock, only the addition.
        If mdePosPal.Parent.MengeBasis > 0 Then
            Dim lagerBewegung As belnetorLagerplatzBuchung = BasicFunctions.CreateLagerPlatzBuchung(Man, mdePosPal.Parent.Parent.Artikelnummer, _
                                                                                          mdePosPal.Parent.Parent.AuspraegungID, _
                                                                                          mdePosPal.Parent.ToLagerPos, _
                                                                                          _belArtZugang, _
                                                                                          "", 0, mdePosPal.Parent.Parent.LagerplatzID)

            _palManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.Zugang
            _palManager.AddPalette(CType(palette.Positionen(0), PalettePosition), mdePosPal.Parent.ToLagerPos, Nothing, Nothing, lagerBewegung, lagerBewegung.ZielLagerPlatz.PlatzHandle)

            _lagerbuchungen.Add(lagerBewegung)
        End If

    End Sub

    Private _lagerbuchungen As List(Of belnetorLagerplatzBuchung)
    Private _palManager As PalettenManager

    Private _belArtEntnahme As String
    Private _belArtZugang As String

    Private Function getLagerJob() As LagerJob
        Dim belegDatum As Date = MdeBeleg.Belegdatum

        If Not Tools.DateTimeHelper.IsValidDate(belegDatum) Then
            belegDatum = Today()
        End If

        ' The ToShortDateString round trip drops the time part, after an invalid Belegdatum has
        ' been replaced with today. Only Erfassungsdatum gets this value; the constructor receives
        ' the unmodified Belegdatum.
        belegDatum = Tools.ConversionHelper.ToDateTime(belegDatum.ToShortDateString)

        Dim lagerjob As LagerJob = New LagerJob(Me.Man, MdeBeleg.Belegdatum, MdeBeleg.Belegjahr)
        lagerjob.Erfassungsdatum = belegDatum

        ' The job user is the MDE recorder, else the Bearbeiter, else the mandant's current user.
        If Not Tools.Info.IsNullOrEmpty(MdeBeleg.MdeErfasser) Then
            lagerjob.Benutzer = MdeBeleg.MdeErfasser
        ElseIf Not Tools.Info.IsNullOrEmpty(MdeBeleg.Bearbeiter) Then
            lagerjob.Benutzer = MdeBeleg.Bearbeiter
        Else
            lagerjob.Benutzer = Man.Benutzer.Name
        End If

        lagerjob.Standardtext = MDE.MdeBelegarten.MdeBelegartStandardtext(Me.Man, MdeBeleg.MdeBelegKennzeichen)
        ' The memo always names MdeErfasser, even when the user above came from a fallback.
        lagerjob.Memo = String.Format("MDE-Erfasser:='{0}'", MdeBeleg.MdeErfasser)

        lagerjob.SaveJob()
        Return lagerjob
    End Function

End Class
