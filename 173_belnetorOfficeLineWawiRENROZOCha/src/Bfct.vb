' Shared helpers for a Windows Forms client. They show messages and errors with a beep, take
' multi-user semaphores with a retry prompt, and read debug flags from the common settings. They
' also prompt for a batch number or an expiry date through ShowSysInput and close or dispose
' recordsets and readers. The two input functions build a parameter string and a ParameterBag,
' pass both to ShowSysInput, and read the entered value back from the bag's "KeyValue" entry.
' LockSemaphore routes its retry prompt through Message. CatchException uses IsDebugDll to decide
' whether a Retry answer breaks into the debugger.
Imports System.Windows.Forms
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Info

Module Bfct

#Region "Module member variables"
    Private Const _modulname As String = "basBfct" ' Used for error reporting
    ''' <summary>
    ''' Module-level instance, created once and shared by every caller of the module.
    ''' </summary>
    Public dalnoVia As New ChargenFunctions
#End Region

#Region "MessageFunktion"
    ''' <summary>
    ''' Returns the button the user pressed. sTitle is typed Object, so any title value is shown
    ''' through its ToString.
    ''' </summary>
    Public Function Message(ByVal message_1 As String, Optional ByVal nButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal sTitle As Object = Nothing) As DialogResult
        'Replace line breaks by "|"
        message_1 = Renlarex.Core.Tools.StringHelper.ReplaceString(message_1, vbCrLf, "|")
        'Replace tabs (vbTab) by "~"
        message_1 = Renlarex.Core.Tools.StringHelper.ReplaceString(message_1, vbTab, "~")
        ' Set the default title if missing (Read from Resource 1000)
        If IsNothing(sTitle) Then sTitle = LoadResString(1000)
        ' Signal the message by a beep sound
        Beep()
        ' show the message
        Return MessageBox.Show(message_1, sTitle.ToString, nButtons)
    End Function
#End Region

#Region "Mehrbenutzersteuerung"
    ''' <summary>
    ''' The semaphore comes from the mandant's multi-user service cast to ISemaphoreService. It is
    ''' handed back ByRef even when the lock failed, so the caller always receives the object.
    ''' Without retry the result reflects only the single attempt.
    ''' </summary>
    Public Function LockSemaphore(ByVal man As Mandant, ByRef semaphore As Renlarex.Core.MultiUser.Semaphore, ByVal name As String, ByVal atom As String, Optional ByVal nMode As Renlarex.Core.MultiUser.SemaphoreLockMode = Renlarex.Core.MultiUser.SemaphoreLockMode.Write, Optional ByVal retry As Boolean = True) As Boolean
        semaphore = CType(man.MultiUserServiceMain, Renlarex.Core.MultiUser.ISemaphoreService).AquireSemaphore(name, atom, nMode)

        If retry Then
            ' Failed is checked again after every Retry call. The loop therefore ends only when a
            ' retried lock succeeds (True) or the user picks Cancel (False).
            While semaphore.Failed
                If Message(semaphore.LockDescription, MessageBoxButtons.RetryCancel) = DialogResult.Retry Then
                    semaphore.Retry()
                Else
                    Return False
                End If
            End While

            Return True
        Else
            Return Not semaphore.Failed
        End If
    End Function
#End Region

#Region "Debug-Mode"
    'Test, ob Programm im Debugmodus läuft. Z.B. um bestimmte Funktionen erst bei Aufruf der .exe zu testen
    Public Function IsDebugMode() As Boolean
        Return Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode
    End Function
    ''' <summary>
    ''' CatchException checks this flag to decide whether a Retry answer breaks into the debugger.
    ''' </summary>
    Public Function IsDebugDll() As Boolean
        Return Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugDll
    End Function
#End Region

#Region "ErrorHandling"
    ''' <summary>
    ''' Builds "Fehlernummer: n", a blank line and the description. The error source is appended
    ''' only in debug mode.
    ''' </summary>
    Public Function gnCatchError(ByVal errorNumber As Integer, ByVal errDescription As String, ByVal errSource As String, ByVal title As String, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        ' Any error while building or showing the message jumps to ERR_Handler, which shows a
        ' fallback text with Err.Number and Err.Description instead.
        On Error GoTo ERR_Handler
        Dim sMessage As String
        sMessage = "Fehlernummer: " & errorNumber & vbCrLf & vbCrLf
        sMessage = sMessage & errDescription
        If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode = True Then
            sMessage = sMessage & vbCrLf & vbCrLf & "Fehlerquelle: """ & errSource & """"
        End If
        Beep()
        ' Adding 48 sets the MsgBoxStyle.Exclamation flag on the requested buttons. For example,
        ' OkOnly (0) becomes 48 and YesNo (4) becomes 52. The Return here keeps execution from
        ' falling into ERR_Handler.
        Return MsgBox(sMessage, CType(buttons + 48, MsgBoxStyle), title)

ERR_Handler:
        Return MsgBox("Ein unbekannter Fehler ist in der Fehlerbehandlungsroutine ""gnCatchError"" aufgetreten!" & vbCrLf & Err.Number & " " & Err.Description,
                      MsgBoxStyle.Exclamation, title)
    End Function

    ''' <summary>
    ''' Extension method, so callers can write ex.CatchException(). An empty title falls back to the
    ''' application title.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function CatchException(ByVal ex As Exception, Optional ByVal title As String = "", Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        Dim displayMessage As String = String.Empty
        Try
            If title = String.Empty Then
                title = My.Application.Info.Title
            End If

            'Fehlermeldung zusammensetzen
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode = True Then
                ' Only debug mode adds the stack trace to the displayed text.
                displayMessage = String.Format("Message: {0}" & Environment.NewLine & "StackTrace: {1}" & Environment.NewLine & "Source: {2}", ex.Message, ex.StackTrace, ex.Source)
            Else
                displayMessage = String.Format("Message: {0}" & Environment.NewLine & "Source: {1}", ex.Message, ex.Source)
            End If

            'Fehlermeldung anzeigen
            Beep() 'zunächst einen Sound ausgeben
            ' The same +48 icon flag as in gnCatchError is used. The clicked button is stored and
            ' evaluated after the follow-up question below.
            Dim result As MsgBoxResult = MsgBox(displayMessage, CType(buttons + 48, MsgBoxStyle), title)

            Dim pause As Boolean = True
            'Nur explizit eine Pause einlegen
            If MsgBox("Programm '" & title & "' weiter fortsetzen ?" & Environment.NewLine & "(Nein = Stop)", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, ex.Source) = MsgBoxResult.No Then
                Diagnostics.Debugger.Break()
            End If

            'Eingabe des Benutzers auswerten
            Select Case result
                ' Ignore is returned to the caller unchanged.
                Case MsgBoxResult.Ignore
                    'kleinere Fehler ohne Auswirkung ignorerien, z.B. "Division durch Null"
                Case MsgBoxResult.Retry
                    'Kodeanalyse starten, wenn DLL im Debugmodus ausgeführt wird
                    If IsDebugDll() Then
                        'Kodeanalyse anzeigen ( STRG + ALT + Q) oder (Debug -> Windows -> Lokal (crtl + alt + v,L))
                        Diagnostics.Debugger.Break()
                    End If
                ' Every other answer, OK included, leaves through Exit Function. The caller then
                ' gets MsgBoxResult's default value 0, not the clicked button.
                Case Else
                    'Fehlerbehandlung unverzüglich beenden
                    Exit Function
            End Select

            Return result
        Catch exCatch As Exception
            ' Two boxes are shown here: the first with Err.Description, the second with the caught
            ' exception's message. Only the second box's result is returned.
            MsgBox("Ein unbekannter Fehler ist in der Fehlerbehandlungsroutine ""CatchException"" aufgetreten!" & Environment.NewLine & Err.Number & " " & Err.Description, MsgBoxStyle.Exclamation, title)
            Return MsgBox("Ein unbekannter Fehler ist in der Fehlerbehandlungsroutine ""CatchException"" aufgetreten!" & Environment.NewLine & Err.Number & " " & exCatch.Message, MsgBoxStyle.Exclamation, title)
        End Try
    End Function

#End Region

#Region "InputBox"
    ''' <summary>
    ''' Returns ShowSysInput's result, which the caller must test for nonzero. Charge is overwritten
    ''' only when that result is nonzero and the bag still holds "KeyValue". An empty article number
    ''' returns Nothing, which is 0 for Short, without showing any dialog.
    ''' </summary>
    Public Function InputChargennummer(ByVal artikel As String, ByRef charge As String) As Short
        Dim paras As String = String.Empty
        Try
            If (IsNullOrEmpty(artikel)) Then
                Return Nothing
            End If
            paras = Renlarex.Core.Tools.Expression.SetParameter(paras, "Caption", LoadResString(1105))
            paras = Renlarex.Core.Tools.Expression.SetParameter(paras, "KeyLabel", LoadResString(1104))
            ' The key format is a run of twenty '&' characters.
            paras = Renlarex.Core.Tools.Expression.SetParameter(paras, "KeyFormat", New String("&"c, 20))
            paras = Renlarex.Core.Tools.Expression.SetParameter(paras, "VarType", CStr(VariantType.String))

            Dim pb As New ParameterBag()
            ' The current charge prefills the input field, and the status line names the article.
            pb.ObjectValues("KeyValue") = charge
            pb.ObjectValues("Status") = String.Format(My.Resources.ChargennummerFuerArtikelX0Eingeben, artikel)
            Dim nRet As Short = ShowSysInput(paras, pb)
            Dim pressOk As Boolean
            If nRet <> 0 And pb.ExistParameter("KeyValue") Then
                charge = ConversionHelper.ToString(pb.ObjectValues("KeyValue"))
                pressOk = ConversionHelper.ToBoolean(pb.ObjectValues("PressOk"))
            End If
            pb = Nothing
            ' Ergebnis zurückgeben
            Return nRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same dialog pattern as InputChargennummer but with a date field. The function may
    ''' loop and show the dialog again when the remaining-shelf-life check is rejected.
    ''' </summary>
    Public Function InputVerfallsdatum(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByRef verfallsdatum As DateTime) As Short
        Dim paras As String = String.Empty
        Try
            If (IsNullOrEmpty(artikel)) Then
                Return Nothing
            End If
            paras = Renlarex.Core.Tools.Expression.SetParameter(paras, "Caption", "Verfallsdatum eingeben")
            paras = Renlarex.Core.Tools.Expression.SetParameter(paras, "KeyLabel", "Verfallsdatum / MHD")
            paras = Renlarex.Core.Tools.Expression.SetParameter(paras, "KeyFormat", "Short Date")
            paras = Renlarex.Core.Tools.Expression.SetParameter(paras, "VarType", CStr(VariantType.Date))

            Dim pb As New ParameterBag()
            ' An existing date prefills the field as a short date string. Otherwise the field
            ' starts empty.
            If (Not IsNullOrEmpty(verfallsdatum)) Then
                pb.ObjectValues("KeyValue") = verfallsdatum.ToShortDateString()
            Else
                pb.ObjectValues("KeyValue") = ""
            End If

            ' The article is always non-empty past the guard above. So without a charge the text
            ' names the article, and with a charge the generic text is shown.
            If (IsNullOrEmpty(charge)) Then
                pb.ObjectValues("Status") = "Bitte ein Verfallsdatum/Mindesthaltbarkeitsdatum für Artikel '" & artikel & "' eingeben."
            ElseIf (IsNullOrEmpty(artikel)) Then
                pb.ObjectValues("Status") = "Bitte ein Verfallsdatum/Mindesthaltbarkeitsdatum für Charge '" & charge & "' eingeben."
            Else
                pb.ObjectValues("Status") = "Bitte ein Verfallsdatum/Mindesthaltbarkeitsdatum eingeben."
            End If

            Dim nRet As Short
            Dim tmpdate As DateTime
            ' The shelf-life check defaults to on. It is switched off only when the lookup below
            ' returns False.
            Dim bMHDRestlaufzeit As Boolean = True
            Dim bAbbruch As Boolean = False
            ' The per-document-type flag is read only when both parameters exist and Erfassungsart
            ' is 4100. It is looked up by the SQL-quoted Belegkennzeichen.
            If (((man.ParameterBag.ExistParameter("Erfassungsart")) AndAlso (man.ParameterBag.ExistParameter("Belegkennzeichen")))) Then
                ' nur bei Einkaufsbelegen prüfen
                If (man.ParameterBag.IntegerValues("Erfassungsart") = 4100) Then
                    bMHDRestlaufzeit = man.MainDevice.GenericConnection.Lookup.GetBoolean("USER_PruefeMHDRestlaufzeit", "KHKEKBelegarten WITH (ReadUnCommitted)", "Kennzeichen = " & SqlStrings.ToSqlString(man.ParameterBag.StringValues("Belegkennzeichen")))
                End If
            End If
            While bAbbruch = False
                nRet = ShowSysInput(paras, pb)
                If nRet <> 0 And pb.ExistParameter("KeyValue") Then
                    ' The stored expiry of the batch is looked up only after the user confirmed a
                    ' new date.
                    tmpdate = ConversionHelper.ToDateTime(pb.ObjectValues("KeyValue"))
                    'Abfragen, ob Verfallsdatum bereits existiert und ob es überschrieben werden soll
                    Dim verfallsdatumCe As DateTime = BasicFunctions.LookupChargeVerfallsdatum(man, artikel, auspraegungId, charge)
                    ' The stored expiry is compared with the new entry. If the user answers No,
                    ' the passed-in date is kept.
                    If (Renlarex.Core.Tools.DateTimeHelper.IsValidDate(verfallsdatumCe) AndAlso (verfallsdatumCe <> tmpdate)) Then
                        If MessageBox.Show(String.Format("Die Charge enthält bereits das Verfallsdatum '{0}'. Möchten Sie den Vorgang fortsetzen?", verfallsdatumCe.Date), "Verfallsdatum", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                            ' Ergebnis zurückgeben
                            verfallsdatum = tmpdate
                        End If
                    Else
                        verfallsdatum = tmpdate
                    End If
                End If
                ' The loop ends after one pass unless the shelf-life warning below is rejected.
                bAbbruch = True
                ' This check runs even when the dialog was cancelled, using whatever verfallsdatum
                ' currently holds.
                If bMHDRestlaufzeit Then
                    Dim artikelFilter As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(artikel))
                    ' Mode 2 reads the manufacturer's day count for this mandant and article.
                    Dim verweildauer As Integer = man.MainDevice.GenericConnection.Lookup.GetInt32("USER_VerweildauerModus", "ELBELORArtikel WITH (ReadUnCommitted)", artikelFilter)
                    If verweildauer = 2 Then ' 2 = Verweildauer  vom Hersteller
                        Dim verweilZeit As Integer = man.MainDevice.GenericConnection.Lookup.GetInt32("USER_VerweildauerHersteller", "ELBELORArtikel WITH (ReadUnCommitted)", artikelFilter)
                        'Prüfen ob das Verfallsdatum - Verweildauer < heute ist
                        If (verfallsdatum <> Date.MinValue AndAlso DateAdd(DateInterval.Day, (verweilZeit * -1), CDate(verfallsdatum)) <= Date.Today) Then
                            If (MessageBox.Show(String.Format("Das Verfallsdatum abzüglich der Restlaufzeit ist kleiner als das heutige Datum." & vbCrLf & "Möchten Sie trotzdem fortfahren?"), "Prüfung MHD-Restlaufzeit", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No) Then
                                ' Answering No clears the date, sets the return value to 0 and
                                ' shows the dialog again.
                                nRet = 0
                                verfallsdatum = Nothing
                                bAbbruch = False
                            End If
                        End If
                    End If
                End If
            End While
            pb = Nothing
            ' Ergebnis zurückgeben
            Return nRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "DB-Objekte zerstören"
    ''' <summary>
    ''' A Nothing recordset is ignored. Close is called only on an open recordset, then the
    ''' recordset is always disposed.
    ''' </summary>
    Public Sub DisposeRecordset(ByVal rs As IGenericRecordset)
        If (rs Is Nothing) Then Return
        If (rs.State = GenericRecordsetState.adStateOpen) Then rs.Close()
        rs.Dispose()
    End Sub

    Public Sub DisposeReader(ByVal reader As IGenericReader)
        If (reader Is Nothing) Then Return
        Try
            ' Errors from Close are swallowed, so the Finally block still disposes the reader.
            Try
                reader.Close()
            Catch ex As Exception
            End Try
        Finally
            reader.Dispose()
        End Try
    End Sub
#End Region
End Module
