' Part of EtikettenJob: loads the label configuration into the job's unit, weight, EAN and pallet
' state, and looks up stock and status data for the job's production order. RefreshFromConfig must
' run before code that reads those fields, because it replaces every conversion factor, unit
' choice and layer separator from a fresh config. GetMaterialChargenPalettenBestand relies on
' SollMengeBasis, FaId and Artikelnummer already being set. It checks several preconditions,
' builds a stock position from the order's material-charge resource, and hands it to
' PalPosReferenceDataProvider.GetBestand. The remaining helpers read or write single flags and IDs
' through lookups and SQL on the client's connection.
Imports System.Text
Imports belnetor.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten.Basic
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.[Shared]
Imports Renlarex.Core
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten


Partial Public Class EtikettenJob

#Region "Deklarationen"

#End Region

#Region "Öffentliche Member"

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Reloads _config for the job's article, variant and the given account, then copies its values
    ''' into the job's fields, overwriting whatever a previous call set.
    ''' </summary>
    Private Sub RefreshFromConfig(ByVal kto As String)

        _config = EtikettenConfigDataProvider.GetConfig _
            (_man, Me.Artikelnummer, Me.AuspraegungId, kto, True, True)

        'Etikettendrucker
        If _config.LagerPlatzID > 0 Then
            ' The target place and its storage identifier change only when the config names a
            ' place (ID > 0); otherwise the previous targets are kept.
            ZielLagerplatzId = _config.LagerPlatzID
            Ziellager = Tools.Lagerplatz2Lagerkennung(_man, ZielLagerplatzId)
        End If

        If Renlarex.Core.Tools.Info.IsNullOrEmpty(_config.PalettenetikettDrucker) = False Then
        End If

        ' Each zero conversion factor below is replaced by 1, so quantities derived from these
        ' factors neither divide by zero nor collapse to 0.
        _mengeBasisEinheit = _config.MengeBasisEinheit
        _mengeBasisNks = _config.MengeBasisNKS
        _mengeVkEinheit = _config.MengeVKEinheit
        _mengeVkUmrechnung = _config.MengeVKUmrechnung
        ' zur Sicherheit (da saögegeführt Wert zu verwenden - Menge haengt dann durch 0=)
        If _mengeVkUmrechnung = 0 Then _mengeVkUmrechnung = 1
        _mengeVkNks = _config.MengeVKNKS
        _mengeVpEinheit = _config.MengeVPEinheit
        _mengeVpUmrechnung = _config.MengeVPUmrechnung
        ' zur Sicherheit (da saögegeführt Wert zu verwenden - Menge haengt dann durch 0=)
        If MengeVpUmrechnung = 0 Then _mengeVpUmrechnung = 1
        _mengeVpNks = _config.MengeVPNKS
        _mengeLagerEinheit = _config.MengeLagerEinheit
        _mengeLagerUmrechnung = _config.MengeLagerUmrechnung
        ' zur Sicherheit (da saögegeführt Wert zu verwenden - Menge haengt dann durch 0=)
        If _mengeLagerUmrechnung = 0 Then _mengeLagerUmrechnung = 1
        _mengeLagerNks = _config.MengeLagerNKS

        ' Without a configured trade-unit quantity type, the quantity, target quantity and trade
        ' unit all fall back to the base unit with type 0 and factor 1. Otherwise all three take
        ' the config's trade unit, so they always agree.
        Dim blnDefault As Boolean
        If _config.MengeArtHandelseinheitDefined = False Then
            blnDefault = True
        End If

        If blnDefault Then
            _mengeArt = 0
            _mengeneinheit = _mengeBasisEinheit

            _sollmengeArt = 0
            _sollmengeEinheit = _mengeBasisEinheit

            _mengeartHandelseinheit = 0
            MEHandelseinheit = _mengeBasisEinheit
            _mengeHandelseinheitUmrechnung = 1
        Else
            _mengeartHandelseinheit = _config.MengeartHandelseinheit
            MEHandelseinheit = _config.HandelseinheitME
            _mengeHandelseinheitUmrechnung = _config.UmrechnungHandelseinheit

            _mengeArt = _mengeartHandelseinheit
            _mengeneinheit = MEHandelseinheit

            _sollmengeArt = _mengeartHandelseinheit
            _sollmengeEinheit = MEHandelseinheit
        End If
        blnDefault = False


        _mengeVerbrauchereinheitenJeHandelseinheit = _config.CUinVKME
        _mengeartVerbrauchereinheit = _config.MengeartVerbrauchereinheit
        MEVerbrauchereinheit = _config.VerbraucherEinheitME
        _mengeVerbrauchereinheitUmrechnung = _config.UmrechnungVerbrauchereinheit

        _mengeVerbrauchereinheitUmrechnung = 0
        ' Consumer-unit factor = trade-unit factor / consumer units per trade unit, e.g. 12 / 6 =
        ' 2. It stays 0 when the count is 0, which avoids a division by zero.
        If _mengeVerbrauchereinheitenJeHandelseinheit <> 0 Then _mengeVerbrauchereinheitUmrechnung = Convert.ToDouble(_mengeHandelseinheitUmrechnung / _mengeVerbrauchereinheitenJeHandelseinheit)

        EANVerbrauchereinheit = _config.EANUnterVP
        EANHandelseinheit = _config.EANHandelseinheit
        EANHandelseinheitIndustrie = _config.EANPalette

        _gewichtBasisNetto = _config.GewichtBasisNetto
        _gewichtBasisBrutto = _config.GewichtBasisBrutto
        _gewichtLmeNetto = _config.GewichtLMENetto
        _gewichtLmeBrutto = _config.GewichtLMEBrutto
        _gewichtVkNetto = _config.GewichtVKNetto
        _gewichtVkBrutto = _config.GewichtVKBrutto
        _gewichtVpNetto = _config.GewichtVPNetto
        _gewichtVpBrutto = _config.GewichtVPBrutto

        'Palette, Lage->
        '... darf nicht auf MngeVK gemapped sein - nur wenn LME und VK identisch
        AnzahlIEKartonProLage = _config.StckLage
        AnzahlLagen = _config.Lagen
        NveNummernkreis = _config.NVENummernkreis
        MehrprodZulaessig = _config.MehrproduktionZulaessig

        ' DirectCast needs the config's carrier to actually be a Ladungstraeger, or it raises
        ' InvalidCastException.
        Me.SetLadungstraeger(DirectCast(_config.Ladungstraeger, Ladungstraeger))

        ' Cleared first so repeated refreshes do not pile up separators from earlier configs.
        Lagentrenner.Clear()
        For Each itemTrenner As Ladungstraeger In _config.Lagentrenner
            Me.SetLagentrenner(itemTrenner)
        Next

        '<- Palette, Lage


    End Sub

    ''' <summary>
    ''' Returns pallet stock of the material charge that the production order FaId consumes. Checks
    ''' run in order and throw OfficeLineException at the first failure: target quantity, production
    ''' flow, charge-number rule, and the presence of a material-charge position.
    ''' </summary>
    Public Function GetMaterialChargenPalettenBestand() As PalettePosReferenceCollection
        'Gleichschaltung Lage.aspx.vb(1203)
        Const strMethodenName As String = "LoadLagenMaterialCharge()"
        Try
            Dim palPosRefCollection As PalettePosReferenceCollection
            Dim blnIsMaterial As Boolean = True

            ' Zero and negative target quantities are both rejected, because the requested stock
            ' quantity is computed from this value.
            If Not (SollMengeBasis > 0) Then
                Throw New OfficeLineException("Sollmenge nicht festgelegt.")
            End If

            'Hier muss einfach ein (einziger) Kind-AL als Weg X vorkommen.
            'Hier spielt es keine Rolle ob schema 4 oder 5 (die Legal Switches bewirken die Aufspaltung der Wege der drohenden Mehrfachstueckung.)
            Dim pps_abl As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaPpsEnum.Fertigungsablauf
            pps_abl = _man.PropertyManager.GetValue(250207807)
            ' Only the WegX_KindMD_KindND production flow is accepted.
            If pps_abl <> belnetor.OfficeLine.Wawi.RENROZO.Basic.abaPpsEnum.Fertigungsablauf.WegX_KindMD_KindND Then
                Throw New OfficeLineException("Fertigungsablauf wird nicht unterstützt.")
            End If

            Dim enrChargenAblauf_Intern As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnumChargen.ChargennummerRegelnArtikel = belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnumChargen.ChargennummerRegelnArtikel.ChargennummernRegelnPflicht

            Dim strSql As Text.StringBuilder

            strSql = New Text.StringBuilder
            ' The article number is quoted with ToSqlString, and the numeric client ID is inserted
            ' directly.
            strSql.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", _man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(Me.Artikelnummer))

            ' The article's charge-number rule is read as an integer and cast to the enum. The
            ' initial value given at the declaration is replaced here.
            enrChargenAblauf_Intern = CType(_man.MainDevice.GenericConnection.Lookup.GetInt32("USER_ChargennummerRegel", "ELBELORArtikel", strSql.ToString), belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnumChargen.ChargennummerRegelnArtikel)

            ' Only articles whose material charge becomes the finished charge are supported.
            If enrChargenAblauf_Intern <> belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnumChargen.ChargennummerRegelnArtikel.ChargennummerAlsChargennummer Then
                Throw New OfficeLineException("Regel für Bildung der Chargennummer 'Materialcharge als Fertigcharge' erforderlich.")
            End If

            Dim tmp_PalMaVbecharge As abaEnumPal.PalettenPPSMaEntnahmeModeEnum
            Dim tmp_MaFreigabStatus As belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS
            Dim tmp_intFaBelPosId As Integer
            Dim dec_MaBelPosMENGE_LME As Decimal
            tmp_PalMaVbecharge = _man.PropertyManager.GetValue(250203959)
            tmp_MaFreigabStatus = _man.PropertyManager.GetValue(250203975)

            tmp_intFaBelPosId = 0
            dec_MaBelPosMENGE_LME = 0

            'Mengen-Eintragung der Material-Charge gibts nur in der Einheit VP (also MNGE_LME) - daher muss eingerechnet werden!
            If BasicFunctions.FaMitMaterialCharge(_man, FaId, True) = True Then
                tmp_intFaBelPosId = BasicFunctions.LookupFaBelPosIdMitMaterialCharge(_man, FaId, True)
                BasicFunctions.LookupFaRessourceMitMaterialCharge(_man, FaId, True, dec_MaBelPosMENGE_LME)
            Else
                'Diese Fehlermeldung wird durchs aufrufende Programm ausgegeben
                Throw New OfficeLineException("Im Fertigungsautrag wurde keine Ressourcenposition für die Material-Charge angegeben.")
            End If

            Dim objLagerPos As LagerPositionWithArtikel = New LagerPositionWithArtikel

            ' The charge and serial-number collections are created if missing, because GetBestand
            ' receives them below.
            If objLagerPos.ChargenCollection Is Nothing Then objLagerPos.ChargenCollection = New ChargenEintragCollection
            If objLagerPos.SeriennummernEintraege Is Nothing Then objLagerPos.SeriennummernEintraege = New SeriennummernEintragCollection

            ' A position ID of 0 means the lookup found no position, and this is rejected just
            ' like a missing resource.
            If tmp_intFaBelPosId > 0 Then
                Dim sbr As System.Text.StringBuilder
                sbr = New Text.StringBuilder
                sbr.Append("SELECT RessourceNummer, AuspraegungId, PlatzID")
                sbr.Append(" FROM ELBELORPpsFaBelegePositionen WITH (ReadUnCommitted)")
                sbr.Append(" WHERE (Mandant = @Mandant) AND (BelPosID = @BelPosID)")

                Dim cmdMatCharge As Renlarex.OfficeLine.Data.IGenericCommand = Me._man.MainDevice.GenericConnection.CreateSqlStringCommand(sbr.ToString)

                ' The client and position ID are passed as typed parameters instead of being
                ' concatenated into the SQL.
                cmdMatCharge.AppendInParameter("Mandant", GetType(Short), Me._man.Id)
                cmdMatCharge.AppendInParameter("BelPosID", GetType(Integer), tmp_intFaBelPosId)
                ' The reader is disposed by Using even if reading throws. Only the first row is
                ' used.
                Using gnrReader As Renlarex.OfficeLine.Data.IGenericReader = Me._man.MainDevice.GenericConnection.ExecuteReader(cmdMatCharge.DynamicSql)
                    If gnrReader.Read Then
                        With objLagerPos
                            .Artikelnummer = gnrReader.GetString("RessourceNummer")
                            .AuspraegungId = gnrReader.GetInt32("AuspraegungId")
                            .PlatzHandle = gnrReader.GetInt32("PlatzID")

                            'Siehe oben Content: Die FA-Materielenträge sind in der Einheit VP, vorgenommen worden.
                            .MengeBasis = SollMengeBasis * dec_MaBelPosMENGE_LME
                            ' MengeBasis, set just above as target quantity times material
                            ' quantity per LME (e.g. 120 × 0.5 = 60), is copied to Menge, so both
                            ' hold the base quantity requested from stock.
                            .Menge = objLagerPos.MengeBasis
                        End With
                    End If
                End Using
            Else
                Throw New OfficeLineException("Im Fertigungsautrag wurde keine Ressourcenposition für die Material-Charge angegeben.")
            End If

            ' Maps the withdrawal mode property to a stock sort order. A mode not matched below
            ' leaves the enum's default value.
            Dim tmp_enrPalettenSort As abaEnumPal.PalettenPosRefSortEnum
            If tmp_PalMaVbecharge = abaEnumPal.PalettenPPSMaEntnahmeModeEnum.Standard Then
                tmp_enrPalettenSort = abaEnumPal.PalettenPosRefSortEnum.ProduktionsChargeDatum_FIFO_
            End If
            If tmp_PalMaVbecharge = abaEnumPal.PalettenPPSMaEntnahmeModeEnum.MengeUndFifoPrioritaet Then
                tmp_enrPalettenSort = abaEnumPal.PalettenPosRefSortEnum.MaterialchargeDatum_FIFO_
            End If
            If tmp_PalMaVbecharge = abaEnumPal.PalettenPPSMaEntnahmeModeEnum.PalettenWirdNachMaVbeChargeVorgebucht Then
                tmp_enrPalettenSort = abaEnumPal.PalettenPosRefSortEnum.MaterialchargeDatumUndFremdfertiger
            End If
            If tmp_PalMaVbecharge = abaEnumPal.PalettenPPSMaEntnahmeModeEnum.FremdFertigerNachFifoPrioritaet Then
                tmp_enrPalettenSort = abaEnumPal.PalettenPosRefSortEnum.MaterialchargeUndFremdfertiger
            End If


            'jetzt halt in die Legacy-Interface reinführen - um so viel zu LegacyCode es reinzubekommen
            Dim palPosRefFaMaterial_Collection As PalettePosReferenceCollection
            With objLagerPos
                ' Stock is requested for the resource's article, variant and place, for the
                ' computed base quantity, filtered by the release status property read earlier.
                palPosRefFaMaterial_Collection = PalPosReferenceDataProvider.GetBestand(_man, .Artikelnummer, .AuspraegungId _
                                    , .PlatzHandle, .MengeBasis, .ChargenCollection, .SeriennummernEintraege, tmp_enrPalettenSort, tmp_MaFreigabStatus, 0)

            End With

            Return palPosRefFaMaterial_Collection

        Catch ex As Exception
            ' Rethrows unchanged so callers receive the original exception and stack.
            Throw
        End Try
    End Function

#End Region

#Region "Ausgelagerte Funktionen aus .Verbrauch"

#Region "Palette"

    ''' <summary>
    ''' Sets IstBeendet to -1 on every applicator row whose MaschinenNr equals this job's
    ''' Arbeitsplatz, marking those print jobs as ended.
    ''' </summary>
    Private Sub ApplikatorDruckjobBeenden()
        On Error GoTo h
        Dim strSql As String

        strSql = "UPDATE abaPalEtiApplikator SET IstBeendet = -1"

        Dim strWhere As String
        ' The workstation value is quoted with ToSqlString before being concatenated into the
        ' WHERE clause.
        strWhere = "(MaschinenNr = " & Renlarex.Core.Tools.SqlStrings.ToSqlString(Arbeitsplatz) & ")"

        strSql = strSql & " WHERE " & strWhere
        _man.MainDevice.GenericConnection.ExecuteNonQuery(strSql)
        Exit Sub

h:
        ' The error is passed to gnCatchError with Abort/Retry/Ignore. Ignore continues after the
        ' failing statement, Retry runs it again, and any other result leaves the sub without
        ' rethrowing.
        Select Case Tools.gnCatchError(Err.Number, _
                Err.Description, _
                "abaPalettenEtikettenJob::gApplikatorDruckjobSperrung", _
                My.Application.Info.Title, _
                MsgBoxStyle.AbortRetryIgnore)
            Case MsgBoxResult.Ignore
                Resume Next
            Case MsgBoxResult.Retry
                Resume
        End Select


    End Sub

#End Region

#Region "Lager"

    ''' <summary>
    ''' Reads the IstBeendet column of the production order FaId from TblFa and converts it to
    ''' Boolean.
    ''' </summary>
    Private Function IstFaBeendet() As Boolean
        Dim strWhere As String
        Dim tmp_istBeendetnullable As Object
        Dim tmp_istBeendet As Boolean

        strWhere = String.Format("Mandant = {0} AND BelID = {1}", _man.Id, FaId)

        ' ReadUncommitted lets the lookup read without waiting on locks, so it may see uncommitted
        ' changes.
        tmp_istBeendetnullable = _man.MainDevice.GenericConnection.Lookup.GetValue("IstBeendet", TblFa & " WITH(ReadUncommitted) ", strWhere)
        tmp_istBeendet = Renlarex.Core.Tools.ConversionHelper.ToBoolean(tmp_istBeendetnullable)
        Return tmp_istBeendet


    End Function

    ''' <summary>
    ''' Wenn die Ressource 'Fremdfertigung' ist, liefert die Funktion die PlatzID des Lagerplatzes des Fremdfertigers, sonst 0
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="faBelId">FA-Beleg Id</param>
    Public Shared Function LookupFaFremdFertigerLagerplatz(ByVal man As Mandant, _
         ByVal faBelId As Integer) As Integer
        ' First lookup: the external manufacturer named on the order's position of resource type
        ' 'FF'.
        Dim sbNo As New StringBuilder
        sbNo.AppendFormat("Mandant = {0} AND BelID = {1} AND RessourceTyp = '{2}'", _
            man.Id, _
            faBelId, "FF")
        Dim strFremdF As String = man.MainDevice.GenericConnection.Lookup.GetString("Fremdfertiger", "ELBELORPpsFaBelegePositionen", sbNo.ToString)

        sbNo = New StringBuilder
        'PlatzID anhand der Lagerkennung ermitteln
        sbNo.AppendFormat("Mandant = {0} AND Lagerkennung = {1} ", _
          man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(strFremdF))

        ' Second lookup: the place whose storage identifier equals that manufacturer name. The
        ' name is quoted with ToSqlString.
        Return man.MainDevice.GenericConnection.Lookup.GetInt32("PlatzID", "ELBELORLagerplaetze", sbNo.ToString)
    End Function


#End Region

#End Region

End Class
