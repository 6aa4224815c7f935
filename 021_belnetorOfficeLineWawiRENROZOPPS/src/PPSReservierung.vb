' Rebooks the palettes reserved for one production order from their current storage places to a
' configured target place, together with their palette tracking data. The constructor reads the
' target place from a Mandant property. When it is 0, no palette manager is created and every
' public method returns at once. Bookings are first queued through PreparePalettenUmbuchen or
' PreparePaletteUmbuchung. ExecuteFaAfterEnd then saves them and runs the palette manager inside
' one database transaction, and failures go into Errors.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Globalization
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration

'NOTE: Mit Hilfe dieser Klasse durchgeführte bestandskassen-wirksamen Umbuchungen (also von S auf D Lagerplätzen) müssen als Reservierungen im Sinn der MBE erkannt und korrekt behandelt werden können
Public Class PPSReservierung

    Private _errors As ApplicationStateInfo
    Private _man As Mandant
    Private _faBelId As Integer
    ''' <summary>
    ''' Filled by PreparePaletteUmbuchung, keyed by the palette position text, and emptied after
    ''' every execution attempt.
    ''' </summary>
    Private _lagerBuchungen As New LagerplatzBuchungCollection
    Private _palManager As Paletten.PalettenManager
    Private _zielLp As Integer

    Public Property Errors() As ApplicationStateInfo
        Get
            ' Created on demand, so passing Nothing to the constructor still gives a usable error
            ' list.
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo()
            End If

            Return _errors
        End Get
        Set(ByVal value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    Public ReadOnly Property ZielLp As Integer
        Get
            Return _zielLp
        End Get
    End Property


    Public Sub New(ByVal man As Mandant, ByVal faBelId As Integer, ByVal errors As ApplicationStateInfo)
        _man = man
        _faBelId = faBelId
        _errors = errors
        '
        _zielLp = Renlarex.Core.Tools.ConversionHelper.ToInt32(_man.PropertyManager.GetValue(250207812))
        If _zielLp = 0 Then
            Return
        End If

        Dim config As BehaviorConfiguration = Paletten.BehaviourConfigurationDataProvider.Create(_man, TrackingEventType.IntraMovement, "IU", Nothing, "")
        _palManager = New Paletten.PalettenManager(_man, config, TrackingEventType.Reservation, My.Resources.InfoPPSReservierungLoeschen, _faBelId, "", True)
    End Sub

    Private Function executeBuchungen(ByVal lagerJob As LagerJob) As Boolean
        Dim palManagerList As New System.Text.StringBuilder

        Try
            ' An empty queue counts as success, so ExecuteFaAfterEnd still goes on to the palette
            ' manager calls.
            If _lagerBuchungen.Count = 0 Then
                Return True
            End If

            Dim lagerFunctions As New LagerFunctions(_man, Now, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)
            ' When no job is passed, a new one is created and saved first. It takes a fresh number
            ' from the counter only if it has no handle yet, so all bookings of this run share one
            ' job.
            If lagerJob Is Nothing Then
                lagerJob = New LagerJob(_man, belnetor.OfficeLine.Integration.BasicFunctions.AppDate, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)
                With lagerJob
                    If (.JobHandle = 0 And .JobHandleNew = 0) Then
                        .JobHandleNew = _man.MainDevice.GetTan("ELBELORLagerplatzbuchungenJobs", _man.Id)
                    End If
                    .Erfassungsdatum = Today
                    .Benutzer = _man.Benutzer.Name
                    .Standardtext = RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PalettenLang$ - Lagerbuchung")
                    .Memo = palManagerList.ToString
                    .SaveJob()
                End With
            End If

            _palManager.IgnoreGARRITIX = True

            For i As Integer = 0 To _lagerBuchungen.Count - 1
                Dim buchung As belnetorLagerplatzBuchung = _lagerBuchungen(i)

                Paletten.BasicFunctions.SetPalettenManager2Lagerbuchung(_palManager, buchung)
                buchung.Message = New Renlarex.OfficeLine.Wawi.Basic.Message()
                ' Routes the booking's dialog requests to _message_MessageBox, which answers them
                ' without user interaction.
                AddHandler buchung.Message.MessageBox, AddressOf Me._message_MessageBox

                buchung.GarritixProperties.IntegerValues("belnetorLagerJobID") = lagerJob.JobHandle

                ' On success, the palettes attached to this booking are read and saved for it.
                If (buchung.Save(buchung.HerkunftsLagerPlatz, buchung.ZielLagerPlatz, lagerJob, False, False, True, True, False)) Then
                    Dim buchungId As Integer = buchung.BuchungsHandle

                    Dim palListe = Paletten.PalettenDataProvider.GetPaletten(_man, buchung)
                    Paletten.PalettenDataProvider.Save(_man, palListe, buchung)
                Else

                    ' The message combines the booking's own text and its error summary, joined by
                    ' a line break when both exist. The first failing booking ends the loop, so
                    ' later queued bookings are not saved.
                    Dim msg As String = String.Empty
                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(buchung.MeldungsText) Then
                        msg = msg & buchung.MeldungsText
                    End If

                    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(buchung.Errors.GetDescriptionSummary) Then
                        If Len(msg) > 0 Then
                            msg = msg & (ControlChars.CrLf)
                        End If
                        msg = msg & buchung.Errors.GetDescriptionSummary
                    End If

                    Me.Errors.AppendError(25020, msg)
                    Return False

                End If
            Next

            Return True

        Catch ex As Exception
            Dim exMsg As String
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                exMsg = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                exMsg = ex.Message
            End If

            Me.Errors.AppendError(25020, exMsg)
        Finally
            ' Runs on every path, including the early returns, so the queue is always empty
            ' afterwards and a retry needs fresh preparation.
            _lagerBuchungen.Clear()
        End Try
    End Function

    Public Sub ExecuteFaAfterEnd()
        If _zielLp = 0 Then
            Return
        End If

        Dim transStarted As Boolean = False
        Try
            ' Bookings and palette updates share one transaction. transStarted stays True until
            ' the commit, so any exception leads to a rollback in Finally.
            Me._man.MainDevice.GenericConnection.BeginTransaction()
            transStarted = True

            If Not executeBuchungen(Nothing) Then
                ' Turns a False result into an exception so that Finally rolls back, carrying the
                ' collected error summary.
                Throw New OfficeLineException(Me.Errors.GetDescriptionSummary)
            End If
            _palManager.ExecuteBeforeOL()
            _palManager.ExecuteAfterOL()

            Me._man.MainDevice.GenericConnection.CommitTransaction()
            transStarted = False

        Catch ex As Exception
            Throw
        Finally
            If transStarted Then Me._man.MainDevice.GenericConnection.RollbackTransaction()
        End Try
    End Sub

    Public Sub PreparePalettenUmbuchen()
        If _zielLp = 0 Then
            Return
        End If

        ' A new manager replaces the one from the constructor, dropping anything registered with
        ' it before.
        Dim config As BehaviorConfiguration = Paletten.BehaviourConfigurationDataProvider.Create(_man, TrackingEventType.IntraMovement, "IU", Nothing, "")
        _palManager = New Paletten.PalettenManager(_man, config, TrackingEventType.Reservation, My.Resources.InfoPPSReservierungLoeschen, _faBelId, "", True)

        Try
            Dim list = belnetor.Sage100.Integration.Reservierung.Data.ReservierungData.GetVersandeinheitReservierungenForFertigungMitBestand(_man, _faBelId, Nothing, Nothing, Nothing, Nothing)

            If list.Any() Then
                'NOTE: we need to remove articles that have NO Vunr
                list.RemoveAll(Function(r) r.Versandeinheit.GetValueOrDefault = 0)

                ' Both shipping unit and document year fall back to 0 when missing; units of 0
                ' have already been removed.
                list.ForEach(Sub(p)
                                 PreparePaletteUmbuchung(p.Versandeinheit.GetValueOrDefault, p.Belegjahr.GetValueOrDefault)
                             End Sub)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub


    Public Sub PreparePaletteUmbuchung(ByVal versandeinheit As Int64, ByVal belegjahr As Int16)
        If _zielLp = 0 Then
            Return
        End If

        Dim pal As Paletten.Palette = _palManager.GetPalette(versandeinheit.ToString(), belegjahr)

        ' Palettes not in stock are skipped, so nothing is queued for them.
        If Not pal.IstInBestand Then
            Return
        End If

        For Each l In pal.Positionen
            Dim pos As Paletten.PalettePosition = l

            ' Creates one booking per palette position, moving its article and variant from the
            ' palette's storage place to the target place.
            Dim buchung As LagerplatzBuchung = belnetor.OfficeLine.Integration.BasicFunctions.CreateLagerPlatzBuchung(_man, pos.Artikelnummer, pos.AuspraegungID, Paletten.PalettenConvertor.ToLagerPosition(pos), "IU", My.Resources.InfoPPSReservierungLoeschen, pos.ParentPalette.LagerplatzID, _zielLp)

            ' The same booking is registered with the palette manager and queued, which lets
            ' execution link the palette data to the saved booking.
            _palManager.AddPalette(pos, pos.ToLagerPosition(), Nothing, Nothing, buchung, _zielLp)
            _lagerBuchungen.Add(buchung, pos.ToString())
        Next
    End Sub


    Private Sub _message_MessageBox(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        ' Gives fixed answers: Yes for 42700, 41034 and 42703, and No for 41183 and 41184. Any
        ' other number leaves e.Result as the sender set it.
        Select Case e.MessageNumber
            Case 42700 'IM_MinusB_Lager_Auto_Mb_Dia
                e.Result = MsgBoxResult.Yes
            Case 41034
                e.Result = MsgBoxResult.Yes
            Case 41183
                e.Result = MsgBoxResult.No
            Case 41184
                e.Result = MsgBoxResult.No
            Case 42703 'IM_NegativeMengen
                e.Result = MsgBoxResult.Yes
            Case Else
        End Select
    End Sub

End Class
