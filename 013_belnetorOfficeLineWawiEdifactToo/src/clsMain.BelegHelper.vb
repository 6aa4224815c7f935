Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Engine

Partial Public Class clsMain

#Region "Sätze"

    '
    ' --- 110 ---
    '
    Public Function SatzBest110(ByRef xbest110 As Bestellung.EDI_Best110) As Boolean
        ' Stores the caller's instance itself, not a copy, so later changes made by the caller are
        ' visible through the field.
        _best110 = xbest110

    End Function

    Public Function SatzBest0(ByRef xbest0 As Bestellung.EDI_Best0) As Boolean
        _best0 = xbest0

    End Function

    Public Function SatzBest115(ByRef xbest115 As Bestellung.EDI_Best115) As Boolean
        _best115 = xbest115

    End Function

    Public Function SatzBest120(ByRef xbest120 As Bestellung.EDI_Best120) As Boolean
        _best120 = xbest120

    End Function

    Public Function SatzBest130(ByRef xbest130 As Bestellung.EDI_Best130) As Boolean
        _best130 = xbest130

    End Function

    Public Function SatzBest190(ByRef xbest190 As Bestellung.EDI_Best190) As Boolean
        _best190 = xbest190

    End Function

    Public Function SatzBest290(ByRef xbest290 As Bestellung.EDI_Best290) As Boolean
        _best290 = xbest290

    End Function

    Public Function SatzBest50(ByRef xbest50 As Bestellung.EDI_Best50) As Boolean
        _best50 = xbest50

    End Function

    Public Function SatzBestPos(ByRef xbestPos As Bestellung.EDI_BestPos) As Boolean
        _bestPos = xbestPos

    End Function

    Public Function SatzBestPosText(ByRef xbestPosText As Bestellung.EDI_BestPosText) As Boolean
        _bestPosText = xbestPosText

    End Function

    Public Function SatzIO050(ByRef xIO050 As IO.EDI_IO050) As Boolean
        _IO050 = xIO050

    End Function

    Public Function SatzIO100(ByRef xIO100 As IO.EDI_IO100) As Boolean
        _IO100 = xIO100
    End Function

    Public Function SatzIO110(ByRef xIO110 As IO.EDI_IO110) As Boolean
        _IO110 = xIO110
    End Function

    Public Function SatzIO115(ByRef xIO115 As IO.EDI_IO115) As Boolean
        _IO115 = xIO115
    End Function

    Public Function SatzIO120(ByRef xIO120 As IO.EDI_IO120) As Boolean
        _IO120 = xIO120
    End Function

    Public Function SatzIO200(ByRef xIO200 As IO.EDI_IO200) As Boolean
        _IO200 = xIO200
    End Function

    Public Function SatzIO210(ByRef xIO210 As IO.EDI_IO210) As Boolean
        _IO210 = xIO210
    End Function

    Public Function SatzIO220(ByRef xIO220 As IO.EDI_IO220) As Boolean
        _IO220 = xIO220
    End Function

    Public Function SatzIO300(ByRef xIO300 As IO.EDI_IO300) As Boolean
        _IO300 = xIO300
    End Function

    Public Function SatzIV050(ByRef xIV050 As IV.EDI_IV050) As Boolean
        _IV050 = xIV050
    End Function

    Public Function SatzIV100(ByRef xIV100 As IV.EDI_IV100) As Boolean
        _IV100 = xIV100
    End Function

    Public Function SatzIV105(ByRef xIV105 As IV.EDI_IV105) As Boolean
        _IV105 = xIV105
    End Function

    Public Function SatzIV120(ByRef xIV120 As IV.EDI_IV120) As Boolean
        _IV120 = xIV120
    End Function

    Public Function SatzIV200(ByRef xIV200 As IV.EDI_IV200) As Boolean
        _IV200 = xIV200
    End Function

    Public Function SatzIV225(ByRef xIV225 As IV.EDI_IV225) As Boolean
        _IV225 = xIV225
    End Function

    Public Function SatzSR050(ByRef xSR050 As SR.EDI_SR050) As Boolean
        _SR050 = xSR050
    End Function

    Public Function SatzSR100(ByRef xSR100 As SR.EDI_SR100) As Boolean
        _SR100 = xSR100
    End Function

    Public Function SatzSR105(ByRef xSR105 As SR.EDI_SR105) As Boolean
        _SR105 = xSR105
    End Function

    Public Function SatzSR120(ByRef xSR120 As SR.EDI_SR120) As Boolean
        _SR120 = xSR120
    End Function

    Public Function SatzSR200(ByRef xSR200 As SR.EDI_SR200) As Boolean
        _SR200 = xSR200
    End Function

    Public Function SatzZA050(ByRef xZA050 As ZA.EDI_ZA050) As Boolean
        _ZA050 = xZA050
    End Function

    Public Function SatzZA100(ByRef xZA100 As ZA.EDI_ZA100) As Boolean
        _ZA100 = xZA100
    End Function

    Public Function SatzZA120(ByRef xZA120 As ZA.EDI_ZA120) As Boolean
        _ZA120 = xZA120
    End Function

    Public Function SatzZA200(ByRef xZA200 As ZA.EDI_ZA200) As Boolean
        _ZA200 = xZA200
    End Function

    Public Function SatzZA250(ByRef xZA250 As ZA.EDI_ZA250) As Boolean
        _ZA250 = xZA250
    End Function

    Public Function SatzZA300(ByRef xZA300 As ZA.EDI_ZA300) As Boolean
        _ZA300 = xZA300
    End Function


    ''' <summary>
    ''' Passing Nothing returns False without touching any lock. Otherwise every EDIFACT module lock
    ''' below is released and True is returned, whether or not a lock was held.
    ''' </summary>
    Public Function EDIReset(ByRef man As Renlarex.OfficeLine.Engine.Mandant) As Boolean
        '
        ' --- Reset Sperre für alle edifact-Module (falls EDIFACT Transaktionen abgebrochen werden) ---
        '
        If man Is Nothing Then Return False
        ' Every module that takes a lock must be listed here, or a cancelled transaction leaves
        ' that module locked for the Mandant.
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_EDIFACT)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_Auftragsbestaetigung)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_Bestellung)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_INVRPT)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_Lieferavis)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_Lieferschein)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_Lieferschein_VK)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_LieferscheinImport)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_Order)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_PRICAT)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_Rechnung)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_SalesReport)
        Security.ResetSecurity(man, abaEnum.SECURITY_APPS.SECURITY_APP_Zahlungsavis)
        Return True
    End Function

#End Region

    '*********************************************************************************************************
    ' Funktion:    BelegpositionenLoeschen
    '
    ' Beschreibung:
    '       Löschen aller Belegpositionen
    '
    ' Parameter:
    '       beleg = Verweis auf Beleg
    '
    ' Rückgabewerte:
    '       Verweis auf Beleg mit gelöschten Positionen
    '*********************************************************************************************************
    Public Function BelegpositionenLoeschen(Optional ByRef beleg As Beleg = Nothing) As Beleg
        '
        ' --- Löschen aller Belegpositionen ---
        '
        Dim _beleg As Beleg = Nothing

        ' A Nothing argument is passed straight back as Nothing.
        If beleg IsNot Nothing Then
            Dim iCounter As Integer
            ' Walks from the last index down to 0, because each removal shifts the positions after
            ' it. A forward loop would skip every other position.
            For iCounter = beleg.Positionen.Count - 1 To 0 Step -1
                ' Removed positions go into the delete collection rather than vanishing, so their
                ' deletion is carried out when the Beleg is saved.
                beleg.Positionen.RemoveAndAddToDeleteCollection(beleg.Positionen(iCounter).CollectionKey)
            Next
        End If

        ' Returns the same object that was passed in, with its positions removed.
        _beleg = beleg

        Return _beleg

    End Function

    '*********************************************************************************************************
    ' Funktion:    SetMengeart
    '
    ' Beschreibung:
    '       Setzen der Mengenart der Position und Mengeneinheit, setzt EK Preis
    '
    ' Parameter:
    '       belpos = Verweis auf Belegposition
    '       mengeart = zu setzender Wert der Mengenart
    '*********************************************************************************************************
    Public Sub SetMengeart(ByVal belPos As BelegPosition, ByVal mengeArt As ArtikelMengenart)

        ' Setting the current Mengenart again changes nothing, not even the price.
        If mengeArt = belPos.Mengenart Then Exit Sub

        ' Kept only for the error message below.
        Dim oldMengeart As ArtikelMengenart = belPos.Mengenart

        ' A manual price cannot be recalculated, so the position is rejected before any change.
        If belPos.IstEinzelpreisManuell Then
            Dim errMsg As String = $"Änderung der Mengeneinheit von {oldMengeart} in {mengeArt} für Position {belPos.Positionsnummer} nicht möglch." &
                                   " Grund: Basismenge ist kein Vielfaches der erforderlichen Menge und der Einzelpreis ist geändert."
            Throw New NotSupportedException(errMsg)
        End If

        'Mengenart ändern und Mengeneinheit entsprechend setzen
        Select Case mengeArt
            Case ArtikelMengenart.ArtikelmengeBasismengeneinheit
                belPos.Mengeneinheit = belPos.BasisMengeneinheit
            Case ArtikelMengenart.ArtikelmengeHandelsmengeneinheit
                belPos.Mengeneinheit = belPos.HandelMengeneinheit
            Case ArtikelMengenart.ArtikelmengeVkVerpackungsmengeneinheit
                belPos.Mengeneinheit = belPos.VKVerpackungsMengeneinheit
            Case ArtikelMengenart.ArtikelmengeLagermengeneinheit
                ' Thrown before any property is changed, so the position keeps its old unit.
                Throw New NotSupportedException("Das Ändern der Mengenart für Position " & belPos.Positionsnummer & " in Lager wird nicht unterstützt.")
        End Select

        ' Mengenart is set only after Mengeneinheit, so RefreshBasismenge sees the unit and the
        ' Mengenart together.
        belPos.Mengenart = mengeArt

        'Basismenge und Menge neu berechnen
        belPos.RefreshBasismenge(True)


        'Preise
        If Not belPos.IstEinzelpreisManuell AndAlso belPos.Mengenart <> ArtikelMengenart.ArtikelmengeBasismengeneinheit Then
            ' An automatic price is recalculated for the new unit. For the base unit the current
            ' price is kept.
            belPos.RefreshArtikelpreis()
        Else
            ' A manual price cannot be recalculated. That case is rejected above, before any
            ' property is changed.
        End If

    End Sub

    '*********************************************************************************************************
    ' Funktion:    GetMengeartByEan
    '
    ' Beschreibung:
    '       Logik:
    '       Wenn die Ean mit USER_EANHandelseinheit übereinstimmt, dann ist ArtikelmengeVkVerpackungsmengeneinheit (2) zurück zu geben
    '       Sonst wenn Ean mit USER_EANUnterVP übereinstimmt, dann ist ArtikelmengeHandelsmengeneinheit (1) zurück zu geben;
    '       Sonst wenn Ean mit USER_EANPalette übereinstimmt, dann ArtikelmengeVkVerpackungsmengeneinheit (2) zurück zu geben;
    '       Sonst ArtikelmengeExtern (-1) zurück zu geben
    '
    '       INFO: Artikelmengenart
    '       -1  "Extern"
    '       0   "Basismengeneinheit"
    '       1   "Handelsmengeneinheit"
    '       2   "VK-Verpakungsmengeneinheit"
    '       3   "Lagermengeneinheit"
    '       Deswegen Kompatiblität der Values 0,1 und 2 nicht ändern.
    '
    ' Parameter:
    '       man = Verwies auf Mandant
    '       ean = EAN-Nummer
    '
    ' Rückgabewerte:
    '       0 = Basismengeneinheit
    '       1 = Handelsmengeneinheit
    '       2 = VK-Verpakungsmengeneinheit
    '       -1 = Nicht bewertet, nicht gefunden oder einfach nicht unterstütz
    '*********************************************************************************************************    
    Public Function GetMengeartByEAN(ByVal man As Mandant, ByVal ean As String) As Short

        ' A blank EAN is never looked up and always counts as Extern (-1).
        If String.IsNullOrWhiteSpace(ean) Then
            Return CShort(ArtikelMengenart.ArtikelmengeExtern)
        End If

        ' The order of the checks matters. An EAN stored in several columns gets the result of the
        ' first match, with Handelseinheit before UnterVP before Palette.
        If EANNummerExists(man, "USER_EANHandelseinheit", "ELBELORArtikel", ean) Then
            ' Handelseinheit and Palette both map to VkVerpackungsmengeneinheit (2). The caller
            ' cannot tell them apart.
            Return CShort(ArtikelMengenart.ArtikelmengeVkVerpackungsmengeneinheit)
        ElseIf EANNummerExists(man, "USER_EANUnterVP", "ELBELORArtikel", ean) Then
            Return CShort(ArtikelMengenart.ArtikelmengeHandelsmengeneinheit)
        ElseIf EANNummerExists(man, "USER_EANPalette", "ELBELORArtikel", ean) Then
            'Palette
            Return CShort(ArtikelMengenart.ArtikelmengeVkVerpackungsmengeneinheit)
        Else
            ' A failed database lookup does not end here, because EANNummerExists passes the
            ' exception on.
            Return CShort(ArtikelMengenart.ArtikelmengeExtern)
        End If

    End Function

    '*********************************************************************************************************
    ' Funktion:    GetEanByMengeart
    '
    ' Beschreibung:
    '       Liefert für einen Artikel die EAN-Nummer beim angegebenen Mengenart 
    '
    ' Parameter:
    '       man = Verwies auf Mandant
    '       artikelnummer
    '       auspraegungId 
    '       ArtikelMengenart
    '
    ' Rückgabewerte:
    '       EAN Nummer
    '*********************************************************************************************************    
    Public Function GetEANByMengeart(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Long, ByVal mengenArt As ArtikelMengenart) As String

        ' Without an Artikelnummer no query is run.
        If String.IsNullOrWhiteSpace(artikelnummer) Then
            Return ""
        End If

        Dim result As String = ""

        ' For the Lager unit, and for any other value not listed, the result stays "".
        Select Case (mengenArt)
            Case ArtikelMengenart.ArtikelmengeBasismengeneinheit
                ' Only the base unit is read per variant. AuspraegungID is filtered on only when
                ' auspraegungId is 0 or greater.
                result = GetEANNummer(man, "EANNummer", "ELBELORArtikelVarianten", artikelnummer, auspraegungId)
            Case ArtikelMengenart.ArtikelmengeHandelsmengeneinheit
                'Unterverpackung
                result = GetEANNummer(man, "USER_EANUnterVP", "ELBELORArtikel", artikelnummer, -1)
            Case ArtikelMengenart.ArtikelmengeVkVerpackungsmengeneinheit
                'Palette
                result = GetEANNummer(man, "USER_EANPalette", "ELBELORArtikel", artikelnummer, -1)
                ' Palette is tried before Handelseinheit. This is the reverse of the order used in
                ' GetMengeartByEAN, so an article with both EANs returns the Palette EAN here.
                If String.IsNullOrWhiteSpace(result) Then
                    'Handelseinheit
                    result = GetEANNummer(man, "USER_EANHandelseinheit", "ELBELORArtikel", artikelnummer, -1)
                End If
            Case ArtikelMengenart.ArtikelmengeLagermengeneinheit

        End Select

        Return result

    End Function

    '*********************************************************************************************************
    ' Funktion:    CopyUserFieldsEdifactToBeleg
    '
    ' Beschreibung:
    '       kopiert Userfieldsnamen und Werte von den Edifact-Sätzen nach Beleg
    '           'USER_EDIFACTR' --> 'Weiterverarbeitung empfohlen' (VK)
    '           'USER_EDIFACTR' --> 'Weiterverarbeitung empfohlen' (EK)
    '
    ' Parameter:
    '       man = Verwies auf Mandant
    '       beleg = Verweis auf Beleg
    '       userfieldsEdi = Userfields engl. Name, Typ, usw von Edifactsätzen
    '*********************************************************************************************************    
    Public Sub CopyUserFieldsEdifactToBeleg(ByVal man As Mandant, ByVal beleg As Beleg, ByVal userfieldsEDI As UserDefinedFieldCollection)

        ' Only eaLieferscheinVK gives "VK". Every other Erfassungsart is treated as "EK", so
        ' fieldclass becomes "VKBeleg" or "EKBeleg".
        Dim fieldcallass As String = CStr(IIf(beleg.Erfassungsart = Erfassungsart.eaLieferscheinVK, "VK", "EK"))

        CopyUserFieldsEdifactToUserFieldCollection(userfieldsEDI, beleg.UserProperties, $"{fieldcallass}Beleg")

    End Sub

    '*********************************************************************************************************
    ' Funktion:    CopyUserFieldsEdifactToBelegPosition
    '
    ' Beschreibung:
    '       kopiert Userfieldsnamen und Werte von den Edifact-Sätzen nach BelegPosition
    '           'USER_EDIFACTR' --> 'Weiterverarbeitung empfohlen' (VK)
    '           'USER_EDIFACTR' --> 'Weiterverarbeitung empfohlen' (EK)
    '
    ' Parameter:
    '       man = Verwies auf Mandant
    '       belegPosition = Verweis auf BelegPosition
    '       userfieldsEdi = Userfields engl. Name, Typ, usw von Edifactsätzen
    '*********************************************************************************************************    
    Public Sub CopyUserFieldsEdifactToBelegPosition(ByVal man As Mandant, ByVal belegPosition As BelegPosition, ByVal userfieldsEDI As UserDefinedFieldCollection)

        ' The VK/EK decision comes from the parent Beleg, so the position must already belong to
        ' one.
        Dim fieldcallass As String = CStr(IIf(belegPosition.Parent.Erfassungsart = Erfassungsart.eaLieferscheinVK, "VK", "EK"))

        CopyUserFieldsEdifactToUserFieldCollection(userfieldsEDI, belegPosition.UserProperties, $"{fieldcallass}BelegPosition")

    End Sub

    '*********************************************************************************************************
    ' Funktion:    CopyUserFieldsEdifactToUserFieldCollection
    '
    ' Beschreibung:
    '       kopiert nur die Userfields die in UserDefinedFieldCollection enthalten sind mit dem fieldclass Klassentyp C
    '       (z.B. 'USER_EDIFACTR' --> component= 'abLieferscheinABFBeleg' Klassentyp 'C' dann wird der ByValue in USERPKURL
    '       nur der ByValue aber keinen feldnamen können kopiert werden, weil die Feldnamen anpassbar sind)
    '
    ' Parameter:
    '       userfieldsEdi = Userfields engl. Name, Typ, usw von Edifactsätzen
    '       userfieldsDistination = Quello von UserfieldsNamen und Werte
    '       fieldclass = '...Beleg, Klassentype C' oder '...BelegPosition, Klassentype CP' usw ...
    '
    ' Komponenten für beide Bereiche: VK und EK also abLieferscheinABFBeleg und belLieferscheinBeleg
    ' können dupliziert werden weil der Feldname angepasst ist. 
    ' Auch die Anzahl der Userfields in dieselben Komponent kann variiert werden (im Wawicustomizing)
    '
    '*********************************************************************************************************    
    Private Sub CopyUserFieldsEdifactToUserFieldCollection(ByVal userfieldsEDI As UserDefinedFieldCollection, ByVal userfieldsDistination As UserDefinedFieldCollection, ByVal fieldclass As String)

        If userfieldsEDI Is Nothing Then Exit Sub

        ' Field names are split on "." into parts. For example, "VKBeleg.USER_EDIFACTR" gives the
        ' component "VKBeleg" and the user field "USER_EDIFACTR".
        For Each userfieldEdi As UserDefinedField In userfieldsEDI
            Dim componentList As New List(Of String)
            componentList.AddRange(userfieldEdi.Name.Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries))

            If Not componentList.Any Then Exit Sub

            ' Contains also matches longer names. For example, "VKBelegPosition" contains
            ' "VKBeleg". The exact comparison below then skips such entries, so Beleg fields and
            ' position fields stay apart.
            Dim component As String = componentList.Find(Function(x) x.ToLower.Contains(fieldclass.ToLower))
            Dim userfieldName As String = componentList.Find(Function(x) x.ToLower.Contains("USER_".ToLower))

            ' Comparisons are case-insensitive. Fields meant for another class are skipped and do
            ' not stop the loop.
            If component Is Nothing OrElse component.ToLower <> fieldclass.ToLower Then Continue For

            ' Only the value is copied, and only into a user field that already exists on the
            ' target. No new field is created on the Beleg or the position.
            If userfieldsDistination.Any(Function(x) x.Name.ToLower = userfieldName.ToLower()) Then
                ' A value the target field rejects is logged and skipped, so the remaining fields
                ' are still copied.
                Try
                    userfieldsDistination(userfieldName).Value = userfieldEdi.Value
                Catch ex As Exception
                    belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex)
                End Try
            End If

        Next

    End Sub

    '*********************************************************************************************************
    ' Funktion:    AddUserFieldEDI
    '
    ' Beschreibung:
    ' füge dynamisch Feld in die UserDefinedFieldCollection hinzu, beispielsweise 'USER_EDIFACTR' in Beleg
    ' oder irgendwelchen User_xy direkt aus dem Edifact Customizing Applikation.
    '       
    '
    ' Parameter:
    '       importDefinition: engl. Name von UserField
    '       importvalue = Wert des UserField
    '       userfieldsEDI = Quello von UserfieldsNamen und Werte
    '
    '*********************************************************************************************************
    Public Sub AddUserFieldEDI(ByVal importDefinition As String, ByVal importValue As String, ByVal userfieldsEDI As UserDefinedFieldCollection)
        '
        'initialisiere das Feldname des Userfields
        '
        Dim fieldname As String = importDefinition

        ' Blank names, names without "USER_" anywhere (case-insensitive) and a missing collection
        ' are ignored without any error.
        If String.IsNullOrWhiteSpace(fieldname) Then
            Exit Sub
        ElseIf Not fieldname.ToLower.Contains("USER_".ToLower) Then
            Exit Sub
        ElseIf userfieldsEDI Is Nothing Then
            Exit Sub
        ElseIf userfieldsEDI.Any(Function(x) x.Name.ToLower = fieldname.ToLower()) Then
            Exit Sub  'nur Userfields die in Edifact Customizing aktiviert sind
        Else
            ' Every field added here is typed as String, whatever the import value holds.
            userfieldsEDI.Add(New UserDefinedField(fieldname, fieldname, 200, False, UserDefinedFieldType.String, True, "") With {.Value = importValue})
        End If

    End Sub

    ''' <summary>
    ''' Exceptions are passed on to the caller, so a database error is not taken for a missing
    ''' EAN.
    ''' </summary>
    Private Function EANNummerExists(ByVal man As Mandant, ByVal field As String, ByVal table As String, ByVal value As String) As Boolean

        Try
            ' Only the value is escaped with ToSqlString. Field and table are placed into the
            ' query as given, which is why callers pass fixed column and table names.
            ' Readuncommitted reads without waiting for locks and can see uncommitted rows.
            If man.MainDevice.GenericConnection.Lookup.RowExists(field, $"{table} with (Readuncommitted)", $"Mandant = {man.Id} and {field} = {Renlarex.Core.Tools.SqlStrings.ToSqlString(value)}") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Exceptions from the lookup are passed on. Returns "" when auspraegungId is negative and no
    ''' AuspraegungID filter is applied.
    ''' </summary>
    Private Function GetEANNummer(ByVal man As Mandant, ByVal field As String, ByVal table As String, ByVal artikelnummer As String, ByVal auspraegungId As Long) As String

        Try
            Dim sb As New System.Text.StringBuilder

            ' AppendLine adds a line break before " and AuspraegungID". SQL treats it as
            ' whitespace.
            sb.AppendLine($"Mandant = {man.Id} and Artikelnummer = {Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer)}")

            If auspraegungId >= 0 Then
                sb.Append($" and AuspraegungID = {auspraegungId}")
            End If

            Return man.MainDevice.GenericConnection.Lookup.GetString(field, $"{table} with (Readuncommitted)", sb.ToString)
        Catch ex As Exception
            Throw
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Rahmenvertragszuordnung automatisch
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="beleg"></param>
    ''' <param name="belegPosition"></param>
    ''' <remarks></remarks>
    Public Sub RahmenvertragZuordnungAutomatisch(ByVal man As Mandant, ByVal beleg As Beleg, ByVal belegPosition As BelegPosition)
        RahmenvertragsHelper.RahmenvertragZuordnungAutomatisch(man, beleg, belegPosition)
    End Sub

    ''' <summary>
    ''' Neuer Abfall-Beleg erstellen
    ''' </summary>
    ''' <param name="erfassungsart">Erfassungsart</param>
    ''' <returns></returns>
    Public Function GetNewAbfBeleg(ByVal erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, ByVal isDataService As Boolean) As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
        ' Uses the Mandant held by Engine, not one supplied by the caller.
        Return New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(Engine.Mandant, erfassungsart, isDataService)
    End Function

End Class
