Option Strict Off
Option Explicit On
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen.AnalysenMerkmalFunctionsSql
Imports belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Security
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegBasic

Partial Public Class ChargenFunctions

    ''' <summary>
    ''' Funktion zum kopieren der Analysemerkmale entweder des Artikels oder des Kontos, einer Wiederholung bzw. eines
    ''' Referenzbelegs in eine andere Charge.
    ''' </summary>
    ''' <param name="man">Der gewünschte Mandant</param>
    ''' <param name="artikel">Artikel, dessen Analysemerkmale kopiert werden sollen.</param>
    ''' <param name="auspraegungId">Ausprägung des Artikels.</param>
    ''' <param name="charge">Diese Charge soll mit Analysemerkmalen kopiert werden.</param>
    ''' <param name="wiederholungsID">Wiederholungsitem mit Analysemerkmalen</param>
    ''' <param name="wiederholungsTyp">Wiederholungstyp - Menge oder Werte</param>
    ''' <param name="mode">Modus Konto oder Artikel</param>
    ''' <param name="referenz">Referenz auf einen Analysetypen</param>
    Private Shared Sub AnalysenMerkmaleCopyValues(ByVal man As Mandant,
                                                  ByVal artikel As String,
                                                  ByVal auspraegungId As Integer,
                                                  ByVal charge As String,
                                                  ByVal kto As String,
                                                  ByVal wiederholungsId As Integer,
                                                  ByVal wiederholungsTyp As abaWiederholungsTyp,
                                                  ByVal probenPalette As String,
                                                  ByVal probenQuelle As String,
                                                  ByVal mode As abaEnum.AnalysenCopyModes,
                                                  Optional ByVal referenz As String = "EMPTY")
        ' These two checks sit outside the Try block, so the ArgumentNullException reaches the
        ' caller.
        If Info.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If Info.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        ' The mode is checked before any database access, so an unsupported mode throws
        ' ArgumentException instead of being swallowed by the handler below.
        Select Case mode
            Case abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel,
                abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto

            Case Else
                Throw New ArgumentException(String.Format("Kopier-Modus '{0}' für Analysenmerkmale nicht unterstützt.", mode.ToString))
        End Select

        Dim rueckwirkend As Boolean = False
        Dim command As IGenericCommand = Nothing

        Try
            ' Nothing and "" both become the sentinel "EMPTY". Upper-casing makes the
            ' comparison below case-insensitive, so "empty" also means not retroactive.
            If Info.IsNullOrEmpty(referenz) Then referenz = "EMPTY"
            referenz = referenz.ToUpperInvariant

            ' Any other reference switches both select commands to retroactive mode.
            If referenz <> "EMPTY" Then rueckwirkend = True
            'Neue WiederholungsID holen
            If wiederholungsTyp IsNot Nothing Then
                ' A new repetition id is drawn only for a repetition that has none yet. A
                ' positive id passed in is kept.
                If wiederholungsId <= 0 Then
                    wiederholungsId = BasicFunctions.GetChargenTan(man, "abaWiederholungsID", 1)
                End If
            End If
            Select Case mode
                Case abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel
                    command = ArtikelAnalysenMerkmaleSelectCommand(man, artikel, auspraegungId, wiederholungsTyp?.WiederholungsTyp, rueckwirkend, referenz)
                Case abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto
                    command = KontoAnalysenMerkmaleSelectCommand(man, artikel, auspraegungId, kto, True, rueckwirkend, referenz)
            End Select
            ' The mode check at the start leaves only the two modes handled above, so command
            ' is always set here.
            Using reader As IGenericReader = command.ExecuteReader
                While reader.Read
                    Dim sollAnalyseExistiert As Boolean = False
                    'sollAnalyseExistiert wird als Vorbelegungswert mit false initialisiert
                    Dim analysenmerkmalId As Integer = reader.GetInt32("MerkmalID")
                    ' With Option Strict Off, the Int16 column is converted implicitly to the
                    ' enum type.
                    Dim typ As obvetorEnum.olUserType = reader.GetInt16("MerkmalTyp")
                    Dim nullable As Boolean = False
                    'Wenn wir uns auf der Wiederholung befinden, dann muss kein Analysemerkmal-Check gemacht werden
                    If wiederholungsTyp Is Nothing Then
                        ' The existence check runs only when there is no repetition. With a
                        ' repetition, sollAnalyseExistiert stays False and every active row
                        ' passes that part of the filter.
                        sollAnalyseExistiert = ChargenAnalysenDataProvider.IstAnalysenMerkmalInChargeVorhanden(man, artikel, auspraegungId, charge, analysenmerkmalId, referenz)
                    End If

                    ' The filter below copies only features not yet on the lot and marked
                    ' Aktiv. In article mode the feature must also be nullable, while account
                    ' mode takes every active one.
                    nullable = reader.GetDBBoolean("Nullable")

                    'Ist das Merkmal nullable und ist aktiv, dann kopieren wir es
                    If _
                        Not sollAnalyseExistiert AndAlso _
                        reader.GetDBBoolean("Aktiv") AndAlso _
                        ((nullable AndAlso mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel) Or mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto) Then

                        Dim bSollAnalyse As Boolean = False
                        ' A mode other than Anzahl, Tage or Stunden leaves bSollAnalyse False,
                        ' so such a feature is never copied.
                        Dim intervallModus As abaEnum.AnalyseIntervallModus = reader.GetInt16("AnalyseIntervallModus")
                        Dim analyseIntervall As Int16 = reader.GetInt16("AnalyseIntervall")
                        Dim analyseIntervallCounter As Int16 = reader.GetInt16("AnalyseIntervallCounter")

                        If intervallModus = abaEnum.AnalyseIntervallModus.Anzahl Then
                            ' An interval of 0 or 1 copies the feature every time, and the
                            ' stored counter is neither read nor updated.
                            If analyseIntervall <= 1 Then
                                'Intervall 0 oder 1 bedeutet immer, dass die Analyse vorgenommen werden muss
                                bSollAnalyse = True
                            Else
                                ' The counter is written back even when no analysis is due, so
                                ' the count carries over from one lot to the next. Example
                                ' with interval 3 and stored counter 0: the first lot stores
                                ' 1, the second stores 2, and the third reaches 3, resets to 0
                                ' and copies the feature. The copy therefore happens on every
                                ' third lot.
                                analyseIntervallCounter += 1
                                If analyseIntervallCounter >= analyseIntervall Then
                                    analyseIntervallCounter = 0
                                    bSollAnalyse = True
                                Else
                                    bSollAnalyse = False
                                End If

                                If mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeArtikel Then
                                    ' Both modes call the same update. They differ only in the
                                    ' last argument, which follows the copy mode.
                                    ChargenAnalysenDataProvider.UpdateIntervallCounterArtikelAnalysemerkmal(man, artikel, auspraegungId, analysenmerkmalId, analyseIntervallCounter, False)
                                ElseIf mode = abaEnum.AnalysenCopyModes.AnalysenCopyModeKonto Then
                                    ChargenAnalysenDataProvider.UpdateIntervallCounterArtikelAnalysemerkmal(man, artikel, auspraegungId, analysenmerkmalId, analyseIntervallCounter, True)
                                End If

                            End If
                        ElseIf intervallModus = abaEnum.AnalyseIntervallModus.Tage OrElse intervallModus = abaEnum.AnalyseIntervallModus.Stunden Then
                            'Bei Datum- oder Zeitdifferenz muss diese Analyse vorgenommen werden, wenn das Intervall ausgelaufen ist, da
                            'sonst der Wert für den gewünschten Zeitpunkt bereits feststehen würde
                            If ChargenAnalysenDataProvider.AnzahlAnalysenImIntervallZeitraum(man, artikel, auspraegungId, analysenmerkmalId, analyseIntervall, intervallModus) = 0 Then
                                bSollAnalyse = True
                            Else
                                bSollAnalyse = False
                            End If
                        End If

                        If bSollAnalyse Then
                            ' The insert is given the open reader, so it must stay inside the
                            ' loop while the reader is on the current row.
                            ChargenAnalysenDataProvider.InsertAnalysenMerkmalCopy(man, artikel, auspraegungId, charge, mode, referenz, wiederholungsTyp, wiederholungsId, reader, analysenmerkmalId, nullable, typ, probenPalette, probenQuelle)
                        End If
                    End If
                End While
            End Using
        Catch e As Exception
            ' Every exception from the copy ends here and the method returns normally. Inserts
            ' made for earlier rows are not undone in this method.
            Bfct.CatchException(e, "", MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Berechtigung für Chargensperrgrund ändern prüfen
    ''' Chargensperrgrund wird in abaFrmMainSperrgruende in Abhängigkeit von ChargeFreigeben geändert
    ''' Prüfen in Abhängigkeit von ChargeFreigeben die Berechtigung Update bzw. Read für die personalisierte Eigenschaft abaTypedDbQueryDevice
    ''' </summary>
    Private Shared Function HatBerechtigungChargeSperrgrundAendern(ByVal man As Mandant, ByVal freigabe As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
        Dim caption As String
        'Personalisierer Form
        Const formName As String = "abaFrmMainSperrgruende"

        Try
            ' With freigabe set, the check needs the Update privilege on the personalised
            ' form. Otherwise Read is enough, which is also what showing the drop-down of
            ' block reasons needs.
            If freigabe Then
                caption = BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, LoadResString(1118)) 'Sperrgründe
                'Admin,     Charge sperren
                If Not man.Security.ValidateUserPrivilegeUpdate(formName, "Form", man.Benutzer.Name, man.Id) Then
                    ' Both branches report error 5105. In debug mode the text also names the
                    ' operation that was denied.
                    If Bfct.IsDebugMode Then
                        errors.AppendError(5105, String.Format(LoadResString(1117), "Ändern", caption))
                    Else
                        errors.AppendError(5105, String.Format(LoadResString(1116), caption))
                    End If
                    ' Exit Function in a Boolean function returns False, so a missing
                    ' privilege yields False plus one error entry. True is returned only at
                    ' the end.
                    Exit Function
                End If
            Else
                caption = BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, LoadResString(1109)) 'Sperrgründe anzeigen
                'Admin oder Lagerist, Charge freigeben oder sperren --> Dropliste zum Sperrgrund sehen
                If Not man.Security.ValidateUserPrivilegeRead(formName, "Form", man.Benutzer.Name, man.Id) Then
                    If Bfct.IsDebugMode Then
                        errors.AppendError(5105, String.Format(LoadResString(1117), "Lesen", caption))
                    Else
                        errors.AppendError(5105, String.Format(LoadResString(1116), caption))
                    End If
                    Exit Function
                End If
            End If
        Catch ex As Exception
            Throw
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Berechtigung für Chargensonderfreigabe ändern prüfen
    ''' Chargensonderfreigaben wird in abaFrmMainSonderfreigaben in Abhängigkeit von ChargeFreigeben geändert
    ''' Prüfen in Abhängigkeit von ChargeFreigeben die Berechtigung Insert bzw. Update für die personalisierte Eigenschaft abaTypedDbQueryDevice
    ''' </summary>
    Private Shared Function HatBerechtigungChargeSonderfreigabenAendern(ByVal man As Mandant, ByVal freigabe As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
        Dim caption As String
        'Personalisierer Form
        Const formName As String = "abaFrmMainSonderfreigaben"

        Try
            ' Adding a special release needs the Insert privilege, while removing one
            ' (freigabe False) needs Update.
            If freigabe Then
                caption = BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, LoadResString(1113)) 'Sonderfreigabe hinzufügen
                'Admin, Charge freigeben abaPermission CHARGEFREIGABEN
                If Not man.Security.ValidateUserPrivilegeInsert(formName, "Form", man.Benutzer.Name, man.Id) Then
                    If Bfct.IsDebugMode Then
                        errors.AppendError(5105, String.Format(LoadResString(1117), "Einfügen", caption))
                    Else
                        errors.AppendError(5105, String.Format(LoadResString(1116), caption))
                    End If
                    Exit Function
                End If
            Else
                caption = BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, LoadResString(1120)) 'Sonderfreigabe entfernen
                If Not man.Security.ValidateUserPrivilegeUpdate(formName, "Form", man.Benutzer.Name, man.Id) Then
                    If Bfct.IsDebugMode Then
                        errors.AppendError(5105, String.Format(LoadResString(1117), "Ändern", caption))
                    Else
                        errors.AppendError(5105, String.Format(LoadResString(1116), caption))
                    End If
                    Exit Function
                End If
            End If
        Catch ex As Exception
            Throw
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Berechtigung für Palettensperrgrund ändern prüfen
    ''' Palettensperrgrund wird in abaFrmMainSperrgruende_1 in Abhängigkeit von PaletteFreigeben geändert
    ''' Prüfen in Abhängigkeit von PaletteFreigeben die Berechtigung Update bzw. Read für die personalisierte Eigenschaft abaTypedDbQueryDevice
    ''' </summary>
    Private Shared Function HatBerechtigungPaletteSperrgrundAendern(ByVal man As Mandant, ByVal freigabe As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
        Dim caption As String
        'Personalisierer Form
        Const formName As String = "abaFrmMainSperrgruende_1"

        Try
            ' The pallet check follows the same rules as the lot check, but it uses its own
            ' form name, so rights are granted separately.
            If freigabe Then
                caption = BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, LoadResString(1119)) 'Palettensperrgründe
                'Admin, Palette sperren oder freigeben --> Dropliste zum Sperrgrund sehen
                If Not man.Security.ValidateUserPrivilegeUpdate(formName, "Form", man.Benutzer.Name, man.Id) Then
                    If Bfct.IsDebugMode Then
                        errors.AppendError(5105, String.Format(LoadResString(1117), "Ändern", caption))
                    Else
                        errors.AppendError(5105, String.Format(LoadResString(1116), caption))
                    End If
                    Exit Function
                End If
            Else
                caption = BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, LoadResString(1110)) 'Palettensperrgründe anzeigen
                'Admin oder Lagerist, Palette freigeben oder sperren --> Dropliste zum Sperrgrund sehen
                If Not man.Security.ValidateUserPrivilegeRead(formName, "Form", man.Benutzer.Name, man.Id) Then
                    If Bfct.IsDebugMode Then
                        errors.AppendError(5105, String.Format(LoadResString(1117), "Lesen", caption))
                    Else
                        errors.AppendError(5105, String.Format(LoadResString(1116), caption))
                    End If
                    Exit Function
                End If
            End If
        Catch ex As Exception
            Throw
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Berechtigung für Paletensonderfreigabe ändern prüfen
    ''' Paletensonderfreigaben wird in abaFrmMainSonderfreigaben_1 in Abhängigkeit von PaletteFreigeben geändert
    ''' Prüfen in Abhängigkeit von PaletteFreigeben die Berechtigung Insert bzw. Update für die personalisierte Eigenschaft abaTypedDbQueryDevice
    ''' </summary>
    Private Shared Function HatBerechtigungPaletteSonderfreigabenAendern(ByVal man As Mandant, ByVal freigabe As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
        Dim caption As String
        'Personalisierer Form
        Const formName As String = "abaFrmMainSonderfreigaben_1"

        Try
            ' The pallet special release mirrors the lot version: Insert to add and Update to
            ' remove, checked on its own form.
            If freigabe Then
                caption = BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, LoadResString(1114)) 'Sonderfreigabe hinzufügen
                'Admin, Palette freigeben abaPermission Fertigung
                If Not man.Security.ValidateUserPrivilegeInsert(formName, "Form", man.Benutzer.Name, man.Id) Then
                    If Bfct.IsDebugMode Then
                        errors.AppendError(5105, String.Format(LoadResString(1117), "Einfügen", caption))
                    Else
                        errors.AppendError(5105, String.Format(LoadResString(1116), caption))
                    End If
                    Exit Function
                End If
            Else
                caption = BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, LoadResString(1121)) 'Sonderfreigabe entfernen
                If Not man.Security.ValidateUserPrivilegeUpdate(formName, "Form", man.Benutzer.Name, man.Id) Then
                    If Bfct.IsDebugMode Then
                        errors.AppendError(5105, String.Format(LoadResString(1117), "Ändern", caption))
                    Else
                        errors.AppendError(5105, String.Format(LoadResString(1116), caption))
                    End If
                    Exit Function
                End If
            End If
        Catch ex As Exception
            Throw
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Berechtigungen für createChillDetails(),deleteChillDetails(),readChillDetails()
    ''' Berechtigung wird bei der Pflege der Produktabhängigen Prüfkriterien geprüft
    ''' Hier wird das Menü für den Wareneingang angezeigt und die Funktion Kühlschrankung bei Chargen erstellt
    ''' </summary>
    ''' <param name="securityOption">abaEnum.ChargenFunctionsSecurityOptionsEnum</param>
    ''' <param name="errors">für die Errorbehandlung</param>
    Private Shared Function HatBerechtigungChargenFunktion(ByVal man As Mandant, ByVal securityPermission As abaEnum.ChargenFunctionsSecurityPermissionsEnum, ByVal securityOption As abaEnum.ChargenFunctionsSecurityOptionsEnum, ByVal errors As ApplicationStateInfo) As Boolean

        'Permission und Option erzeugen
        Dim permissionName As String = abaEnum.GetChargenFunctionsSecurityPermissionName(securityPermission)
        Dim optionName As String = abaEnum.GetChargenFunctionsSecurityOptionName(securityOption)

        Try
            Dim permissionDescription As String = ""
            Dim permission As SecPermission = man.Security.Permissions.Item(permissionName)
            ' The permission description is read before the check because it is the caption of
            ' the error message.
            permissionDescription = permission.Description

            ' Only the Read privilege of the permission and option pair is tested. Unlike the
            ' form checks above, False is returned explicitly here.
            If Not man.Security.ValidateUserPrivilegeRead(permissionName, optionName, man.Benutzer.Name, man.Id) Then
                'kann die Funktion selbst aufrufen?
                If Bfct.IsDebugMode Then
                    'Projekt steht im Debugmodus
                    errors.AppendError(5105, String.Format(LoadResString(1117), "Lesen", permissionDescription))
                Else
                    errors.AppendError(5105, String.Format(LoadResString(1116), permissionDescription))
                End If
                Return False
            End If

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Lizenzprüfung für Chargen, Technische Chargen oder Paletten
    ''' </summary>
    Private Shared Function LizenzPruefungChargenFreigabe(ByVal man As Mandant, ByVal appID As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS, ByVal proc As String, ByVal errors As ApplicationStateInfo) As Boolean
        Dim bLicense As Boolean = False
        Dim license As abaTools.abaLicense = Nothing
        Dim appTitle As String = ""

        Try
            ' A fresh object lets AppendError run when errors is Nothing. Because the
            ' parameter is ByVal, a caller passing Nothing does not see these messages.
            If errors Is Nothing Then errors = New ApplicationStateInfo
            ' An invalid licence fails with error 5003. The title in the message comes from
            ' the licence when one is returned, and otherwise from a fallback chosen by appID.
            If Not LicenseProvider.bLicValid(man, appID, Nothing, True, Nothing) Then
                license = LicenseProvider.GetLicense(man, appID, Nothing, True, Nothing)
                If Not license Is Nothing Then
                    appTitle = license.sSoftwareName
                Else
                    If appID = belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.CHARGEN Then
                        appTitle = My.Application.Info.Title
                    ElseIf appID = belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.Paletten Then
                        appTitle = "belnetor Paletten Version 5.1"
                    Else
                        appTitle = My.Application.Info.Title
                    End If
                End If
                errors.AppendError(5003, StringHelper.ReplaceString(LoadResString(1003), appTitle))
                license = Nothing
                Return False
            End If

            ' On this path license is always Nothing, since it is assigned only in the invalid
            ' branch, which returns. The licence is therefore always fetched again here.
            If license Is Nothing Then
                license = LicenseProvider.GetLicense(man, appID, Nothing, True, Nothing)
            End If

            ' A valid licence that is not a full version also fails. Its message names proc as
            ' the call that needs the full version.
            bLicense = Not license.bIstVollversion
            license = Nothing

            If bLicense Then 'REM Aufruf nur im Vollversion möglich!
                errors.AppendError(5003, StringHelper.ReplaceString(LoadResString(999), proc))
                license = Nothing
                Return False
            End If

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Email mit Info entsprechend Chargen-/Palettensperrung verschicken
    ''' </summary>
    ''' <param name="man">Aktuell geladener Mandant</param>
    ''' <param name="artikel">Artikel</param>
    ''' <param name="auspraegungId">Ausprägung</param>
    ''' <param name="charge">Charge</param>
    ''' <param name="sperrgrund">Sperrgrund</param>
    ''' <param name="massnahme">Maßnahme</param>
    Private Sub sendSperrungEmail(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String,
                                  ByVal freigabe As Boolean, ByVal sperrgrund As Integer, ByVal massnahme As String)

        Dim sqlStringBuilder As New StringBuilder()

        sqlStringBuilder.AppendFormat("(Mandant = {0} AND Artikel = {1} AND AuspraegungID = {2} AND Charge = {3})",
                                      man.Id.ToString,
                                      SqlStrings.ToSqlString(artikel),
                                      auspraegungId,
                                      SqlStrings.ToSqlString(charge))
        ' Erst einmal muss das Verfallsdatum aus der Datenbank gelesen werden
        Dim verfallsdatumChargeSQL As DateTime = ConversionHelper.ToDateTime(man.MainDevice.Lookup.GetValue("Verfallsdatum", "ELBELORChargen", sqlStringBuilder.ToString))

    End Sub

    ''' <summary>
    ''' Prüft ob beim Artikel das automatische Freigeben gesetzt ist
    ''' </summary>
    ''' <param name="man">der Mandant</param>
    ''' <param name="artikel">Die Artikelnummer</param>
    Public Shared Function ArtikelChargeSofortFreigeben(ByVal man As Mandant, ByVal artikel As String) As Boolean
        Dim lvArtikel As Boolean

        Dim sqlStringBuilder As New StringBuilder()

        ' The article number is passed through SqlStrings.ToSqlString before it goes into the
        ' filter text. Any further criteria added here should be built the same way.
        sqlStringBuilder.AppendFormat("Mandant = {0} AND Artikelnummer = {1}",
                                      man.Id.ToString,
                                      SqlStrings.ToSqlString(artikel))

        lvArtikel = ConversionHelper.ToBoolean(man.MainDevice.Lookup.GetValue("USER_ChargeSofortFreigeben", "ELBELORArtikel", sqlStringBuilder.ToString, False))

        Return lvArtikel
    End Function

End Class
