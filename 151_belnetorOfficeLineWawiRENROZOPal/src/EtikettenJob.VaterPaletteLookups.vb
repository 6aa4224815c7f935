' Creates empty pallets, including the single parent ("Vater") pallet, and fills the label job's
' customer, supplier and document data. It also builds the SQL used to find and lock active jobs
' on workstations, and saves the job's release status. CreateVaterPalette calls
' CreateLeerePaletten with a count of 1 and the parent flag, then keeps the result in
' _vaterPalette. CreateLeerePaletten reports problems through Errors rather than exceptions.
' ActiveJobOnArbeitsplatzSelect feeds both ActiveJobOnArbeitsplatzExists and
' ActiveJobOnArbeitsplatzSperren, and FaVerursacherVkSelect feeds ReadFaVerursacherVkAdresse. All
' of these work on shared instance state such as _man, FaId, AdminModeTmp, _beleg and Errors.
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.Sage100.Integration.Data
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.Core.Tools

Partial Public Class EtikettenJob

#Region "VaterPalettenEtikett Neuanlegen"
  ''' <summary>
  ''' Anlegen der PaletteAN Vater
  ''' Es wurde nur erst ein Job für die Sammelpaletten "Vaterpalette" angelegt
  ''' Jetzt wird die Paletten selber angelegt
  ''' </summary>
  Public Function CreateVaterPalette() As Palette
    Dim palette As Palette
    Dim ladungstraeger As Ladungstraeger
    Dim palettenCollection As PalettenCollection
    palette = Nothing
    ladungstraeger = Nothing
    Try
      ' A load carrier is attached only when a code is configured; otherwise Nothing is passed and
      ' the new pallet keeps whatever carrier GetNewPalette gives it.
      If Not String.IsNullOrEmpty(_config.VaterPalettenEtikettLadungstraegerKz) Then
        ladungstraeger = LadungstraegerDataProvider.GetLadungstraeger(_man, _config.VaterPalettenEtikettLadungstraegerKz)
        ' Both count values are forced to 1, so the clone placed on the parent pallet stands for
        ' exactly one carrier.
        ladungstraeger.AnzahlFaktor = 1
        ladungstraeger.Anzahl = 1
      End If
      ' The job's target storage place becomes the pallet's current place, and the True flag makes
      ' CreateLeerePaletten mark the pallet as not in stock.
      palettenCollection = CreateLeerePaletten(ZielLagerplatzId, 1, ladungstraeger, True)
      ' CreateLeerePaletten returns an empty collection on errors, so palette stays Nothing and
      ' _vaterPalette is reset to Nothing in that case.
      If Not palettenCollection Is Nothing AndAlso palettenCollection.Count > 0 Then
        palette = palettenCollection(0)
      End If
      _vaterPalette = palette
      Return palette
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Erstellen der Palette
  ''' </summary>
  ''' <param name="lagerPlatzId">Lagerplatz der Palette</param>
  ''' <param name="anzahl">Anzahl der anzulegenden Paletten</param>
  ''' <param name="lt">Ladungsträger ist an die Palette übergeben, der Ladungsträger ist aber nicht in der DB</param>
  ''' <param name="vaterpalette">Handelt es sich bei der Palette um eine Paletten anlegen für die Vaterpalette</param>
  Public Function CreateLeerePaletten(ByVal lagerPlatzId As Integer, ByVal anzahl As Integer, ByVal lt As Ladungstraeger, ByVal vaterpalette As Boolean) As PalettenCollection
    ' The collection is created before the Try so that both the early return and the Catch can
    ' hand back the pallets built so far.
    Dim palettenCollection As New PalettenCollection(_man, Nothing, Errors)
    Try
      Dim palettenID As Integer
      Dim versandeinheit As String
      Dim maschinenNummerString As String
      ' The machine number is read from one of two all-users properties, chosen by the parent
      ' flag; it drives both the pallet numbering and the MaschinenNummer field.
      If vaterpalette Then
        maschinenNummerString = _man.PropertyManager.PropertiesAllUsers.GetString(250203958)
      Else
        maschinenNummerString = _man.PropertyManager.PropertiesAllUsers.GetString(250203930)
      End If
      ' The progress meter is sized to anzahl and advanced once per finished pallet; with anzahl 0
      ' or less the loop does not run and an empty collection is returned.
      RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.Resources.MessagePalettenCreate, anzahl))
      For i As Integer = 1 To anzahl
        Dim palette As Palette
        palette = Nothing
        ' Each pass draws the next pallet number for the machine number and converts it into the
        ' shipping-unit key that identifies the pallet.
        palettenID = Wawi.RENROZO.Paletten.BasicFunctions.GetNextPalettennummer(_man, ConversionHelper.ToInt16(maschinenNummerString), Nothing, False, Errors)
        versandeinheit = Wawi.RENROZO.Paletten.BasicFunctions.PalettenID2Versandeinheit(_man, palettenID, 0)
        ' If that shipping unit already exists for Belegjahr, an error is appended and the method
        ' returns at once, without running ExecuteAfterOL. For example, with anzahl 3 and a clash
        ' on the second number, the caller gets a collection holding one pallet.
        If PalettenDataProvider.PaletteExists(_man, versandeinheit, Belegjahr) Then
          Errors.AppendError(25020, String.Format(My.Resources.Resources.ErrorPaletteBereitsVorhanden, Wawi.RENROZO.Paletten.BasicFunctions.FormatVersandeinheit(_man, versandeinheit)))
          Return palettenCollection
        End If
        palette = PalettenManager.GetNewPalette(versandeinheit, Belegjahr, ConversionHelper.ToInt16(maschinenNummerString))
        With palette
          .PalId = palettenID
          .Transporteinheit = Nothing
          ' The target place is cleared and only the current place is set from the argument.
          .ZielLagerplatzId = 0
          .LagerplatzID = lagerPlatzId
          ' A parent pallet is created outside stock; ordinary pallets are created in stock.
          If vaterpalette Then
            .IstInBestand = False
          Else
            .IstInBestand = True
          End If
          .Herstellungsdatum = Now
          .MaschinenNummer = maschinenNummerString
          .SchichtId = Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtID(_man)
          .Schichtart = Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtArt(_man)
          .Schichtnummer = Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtNummer(_man)
          ' The producer comes from an all-users property and falls back to the connection name
          ' when that value is blank.
          .HergestelltVon = _man.PropertyManager.PropertiesAllUsers.GetString(250203921, "")
          If String.IsNullOrWhiteSpace(.HergestelltVon) Then
            .HergestelltVon = _man.ConnectionName()
          End If
          ' Setting USER_Betrieb can throw, for example when that user field is not defined; the
          ' exception is swallowed so pallet creation goes on.
          Try
            .UserDefinedProperty("USER_Betrieb") = .HergestelltVon
          Catch ex As Exception
          End Try
          .HergestelltVonBenutzer = belnetor.OfficeLine.Integration.BasicFunctions.Mitarbeiternummer(_man, _man.Benutzer.Name)
          .IstScanVerarbeitet = True
          .IstGeloescht = False
          .Aktiv = True
        End With
        ' The given carrier is cloned onto the pallet rather than shared, so every pallet gets its
        ' own copy; a different existing carrier is cleared first.
        If Not lt Is Nothing Then
          If Not palette.Ladungstraeger Is Nothing AndAlso Not palette.Ladungstraeger.Equals(lt) Then
            palette.Ladungstraeger.Clear()
          End If
          palette.Ladungstraeger = lt.Clone(palette)
        End If
        ' A factor of 0 is raised to 1, so a carrier always counts at least once.
        If Not palette.Ladungstraeger Is Nothing AndAlso palette.Ladungstraeger.AnzahlFaktor = 0 Then
          palette.Ladungstraeger.AnzahlFaktor = 1
        End If
        ' Validate runs before Recalc, and both run before the pallet is added, so the caller
        ' receives computed pallets.
        palette.Validate(Nothing, Nothing)
        palette.Recalc(True)
        RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())
        palettenCollection.Add(palette)
      Next i
      ' ExecuteAfterOL runs once after the loop. Its errors are copied into this job's Errors and
      ' then cleared, so they are not reported again by a later call.
      PalettenManager.ExecuteAfterOL()
      If PalettenManager.Errors.NumberOfErrors > 0 Then
        PalettenManager.Errors.CopyTo(Errors)
        PalettenManager.Errors.Clear()
      End If
      Return palettenCollection
    Catch ex As Exception
      ' An exception is logged into Errors instead of being thrown, and the partial collection is
      ' returned; callers must check Count and Errors.
      belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
      Return palettenCollection
    End Try
  End Function

#End Region

#Region "InitBelegEmpfaenger"
  Private Sub InitBelegEmpfaenger()
    Try
      ' Manual mode has no document, so the method leaves before any field is touched.
      If (AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_MANUELL) Then
        'Bei manuell Paletten anlegen keine Belegdaten vorhanden
        Exit Sub
      End If
      If (AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_EINKAUF) Then
        ' The address number is reset first, so a failed lookup leaves 0 rather than an older
        ' value.
        Me.LieferantAdressNummer = 0
        Dim where As StringBuilder
        where = New StringBuilder
        where.AppendFormat("Mandant = {0} AND Kto = {1}", _man.Id, SqlStrings.ToSqlString(_beleg.A0Konto))
        ' The supplier's address number is looked up from the account table by client and the
        ' document's A0 account; the other supplier fields are copied from the A0 block.
        LieferantAdressNummer = _man.MainDevice.Lookup.GetInt32("Adresse", "ELBELORKontokorrent", where.ToString)
        Lieferant = _beleg.A0Konto
        LieferantName1 = _beleg.A0Name1
        LieferantName2 = _beleg.A0Name2
        LieferantMatchcode = _beleg.A0Matchcode
        LieferantAnrede = _beleg.A0Anrede
        LieferantLand = _beleg.A0Land
        LieferantOrt = _beleg.A0Ort
        LieferantPlz = _beleg.A0Postleitzahl
        LieferantStrasse = _beleg.A0Strasse
        LieferantZusatz = _beleg.A0Zusatz
        LieferantIln = ""
      ElseIf (AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_VERKAUF) Then
        ' In sales mode the address fields come from the A1 block, while the account and match
        ' code still come from A0.
        Me.KundeAdressNummer = _beleg.A1AdressNummer
        Me.Kunde = _beleg.A0Konto
        KundeName1 = _beleg.A1Name1
        KundeName2 = _beleg.A1Name2
        KundeMatchcode = _beleg.A0Matchcode
        KundeAnrede = _beleg.A1Anrede
        KundeLand = _beleg.A1Land
        KundeOrt = _beleg.A1Ort
        KundePlz = _beleg.A1Postleitzahl
        KundeStrasse = _beleg.A1Strasse
        KundeZusatz = _beleg.A1Zusatz
        KundeIln = ""
      End If
      If Not _beleg Is Nothing Then
        '-----------------------------------------------------------------------
        ' ILN Ermittlung über Versuch auf Property zu setzen
        '-----------------------------------------------------------------------
        Try
          Dim props As UserDefinedFieldCollection
          props = _beleg.UserProperties
          ' USER_ILN is read only when the document's user fields contain it; otherwise the ILN
          ' stays empty, as set above.
          If Not props Is Nothing AndAlso props.Contains("USER_ILN") Then
            Dim ild As UserDefinedField
            ild = props.Item("USER_ILN")
            If Not ild Is Nothing Then
              If (AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_EINKAUF) Then
                LieferantIln = ConversionHelper.ToString(ild.Value)
              ElseIf (AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_VERKAUF) Then
                KundeIln = ConversionHelper.ToString(ild.Value)
              End If
            End If
          End If
        Catch ex As Exception
          Throw
        End Try
      End If
      If Not _beleg Is Nothing Then
        If (AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_EINKAUF) Then
          ' The saved process handle is used when it is positive; otherwise the handle of the
          ' not-yet-saved document is used.
          If _beleg.VorgangsHandle > 0 Then
            VorIdEk = _beleg.VorgangsHandle
          Else
            VorIdEk = _beleg.VorgangsHandleNew
          End If
        Else
          If _beleg.VorgangsHandle > 0 Then
            VorIdVk = _beleg.VorgangsHandle
          Else
            VorIdVk = _beleg.VorgangsHandleNew
          End If
        End If
      End If
      If Not _beleg Is Nothing Then
        If (AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_EINKAUF) Then
          ' The formatted document number is taken only for a saved document (Handle > 0); for a
          ' new one the number field keeps its previous value.
          If _beleg.Handle > 0 Then
            BelIdEk = _beleg.Handle
            BelegnummerEk = _beleg.BelegnummerFormatiert
          Else
            BelIdEk = _beleg.HandleNew
          End If
        Else
          If _beleg.Handle > 0 Then
            BelIdVk = _beleg.Handle
            BelegnummerVk = _beleg.BelegnummerFormatiert
          Else
            BelIdVk = _beleg.HandleNew
          End If
        End If
      End If
      ' Purchase mode uses the position's purchase order number as the reference article number,
      ' sales mode clears it, and any other mode leaves it unchanged.
      If AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_EINKAUF Then
        ReferenzArtikelnummer = _pos.EKBestellnummer
      ElseIf AdminModeTmp = EtikettenEnum.PAL_ETI_ASSIST_MODES.PAL_ETI_ASSIST_MODE_VERKAUF Then
        ReferenzArtikelnummer = ""
      End If
    Catch ex As Exception
      ' The error is logged into Errors and then rethrown, so callers see it as well.
      belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
      Throw
    End Try
  End Sub
#End Region

#Region "LookupPpsVerursacherVkBelPosID"
  Private Function FaVerursacherVkSelect() As String
    Dim where As StringBuilder
    Dim sql As StringBuilder
    where = New StringBuilder()
    sql = New StringBuilder()
    ' DISTINCT merges several positions of the same sales document into one address row;
    ' ReadFaVerursacherVkAdresse uses the result only when exactly one row remains.
    sql.Append("SELECT DISTINCT KHKVKBelege.A0AdressNr")
    sql.Append(", KHKVKBelege.A0Matchcode")
    sql.Append(", KHKVKBelege.A0Empfaenger")
    sql.Append(", KHKVKBelege.A0Anrede")
    sql.Append(", KHKVKBelege.A0Name1")
    sql.Append(", KHKVKBelege.A0Name2")
    sql.Append(", KHKVKBelege.A0Zusatz")
    sql.Append(", KHKVKBelege.A0Strasse")
    sql.Append(", KHKVKBelege.A0Land")
    sql.Append(", KHKVKBelege.A0PLZ")
    sql.Append(", KHKVKBelege.A0Ort")
    sql.Append(", KHKVKBelege.A1AdressNr")
    sql.Append(", KHKVKBelege.A1Anrede")
    sql.Append(", KHKVKBelege.A1Name1")
    sql.Append(", KHKVKBelege.A1Name2")
    sql.Append(", KHKVKBelege.A1Zusatz")
    sql.Append(", KHKVKBelege.A1Strasse")
    sql.Append(", KHKVKBelege.A1Land")
    sql.Append(", KHKVKBelege.A1PLZ")
    sql.Append(", KHKVKBelege.A1Ort")
    sql.Append(" FROM KHKVKBelege WITH(ReadUncommitted)")
    sql.Append("  INNER JOIN KHKVKBelegePositionen WITH(ReadUncommitted)")
    sql.Append("   ON (KHKVKBelege.Mandant = KHKVKBelegePositionen.Mandant)")
    sql.Append("   AND (KHKVKBelege.BelID = KHKVKBelegePositionen.BelID)")
    ' Sales positions are linked to the production order's demand-cause rows by BelPosID =
    ' VerursacherID.
    sql.Append("  INNER JOIN ELBELORPpsFaBelegeBedarfVerursacher WITH(ReadUncommitted)")
    sql.Append("   ON (KHKVKBelegePositionen.Mandant = ELBELORPpsFaBelegeBedarfVerursacher.Mandant)")
    sql.Append("   AND (KHKVKBelegePositionen.BelPosID = ELBELORPpsFaBelegeBedarfVerursacher.VerursacherID)")
    where.AppendFormat("(ELBELORPpsFaBelegeBedarfVerursacher.Mandant = {0})", _man.Id)
    where.AppendFormat(" AND (ELBELORPpsFaBelegeBedarfVerursacher.BelID = {0})", FaId)
    ' Only cause rows of type 0 are taken; client and FaId are integers formatted straight into
    ' the SQL.
    where.AppendFormat(" AND (ELBELORPpsFaBelegeBedarfVerursacher.VerursacherTyp = {0})", 0)
    sql.AppendFormat(" WHERE {0}", where.ToString())
    Return sql.ToString()
  End Function

  Private Sub FaLookupPpsVerursacherVkBelPosId()
    ' Both IDs are reset first, so outside the VAR_PROD_BRARARIX variant they are always 0.
    _ppsVkVerursacherBelPosId = 0
    _ppsVkVerursacherVorId = 0
    If VarianteProduktion <> Wawi.RENROZO.Basic.abaEnum.VAR_PROD_BRARARIX Then
      Exit Sub
    End If
    _ppsVkVerursacherBelPosId = Wawi.RENROZO.Paletten.BasicFunctions.LookupPpsVkVerursacherBelPosID(_man, _faId)
    ' The process ID is looked up from the position ID found in the line above, so the two calls
    ' must stay in this order.
    _ppsVkVerursacherVorId = Wawi.RENROZO.Paletten.BasicFunctions.LookupPpsVkVerursacherVorID(_man, _ppsVkVerursacherBelPosId)
  End Sub
#End Region

#Region "JobId"
  Private Function ActiveJobOnArbeitsplatzSelect() As String
    Dim whereJob As StringBuilder
    Dim whereMaschine As StringBuilder
    Dim fromFa As StringBuilder
    Dim sql As StringBuilder
    whereJob = New StringBuilder()
    whereMaschine = New StringBuilder()
    fromFa = New StringBuilder()
    sql = New StringBuilder()
    whereJob.AppendFormat("(abaPalettenEtikettenJobs.Mandant = {0})", _man.Id)
    ' Arbeitsplatz is a comma-separated list. Each non-empty entry becomes a MaschinenNr clause,
    ' and the clauses are joined with OR; "M1,M2" gives (clause M1 OR clause M2) ANDed to the
    ' client filter.
    If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(Arbeitsplatz) Then
      Dim count As Short
      count = CType(Expression.Count(Arbeitsplatz, ","), Int16)
      For i As Short = 1 To count Step 1
        Dim arb As String
        arb = Expression.Parse(Arbeitsplatz, i, ",")
        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(arb) Then
          If whereMaschine.Length > 0 Then
            whereMaschine.Append(" OR ")
          End If
          whereMaschine.Append(Wawi.RENROZO.Basic.BasicFunctions.GetClause4Maschinennummer(arb, "abaPalettenEtikettenJobs.MaschinenNr"))
        End If
      Next i
    End If
    ' Without any usable entry no machine filter is added, so jobs of every workstation of the
    ' client match.
    If whereMaschine.Length > 0 Then
      whereJob.AppendFormat(" AND ({0})", whereMaschine.ToString())
    End If
    ' Only released jobs that are not finished count as active; release is stored as any non-zero
    ' value.
    whereJob.Append(" AND (abaPalettenEtikettenJobs.IstFreigegeben <> 0)")
    whereJob.Append(" AND (abaPalettenEtikettenJobs.IstBeendet = 0)")
    ' With a production order set, a LEFT JOIN to TblFa excludes jobs whose order is finished;
    ' ISNULL keeps jobs that have no matching order row.
    If FaId > 0 Then
      fromFa.AppendFormat(" LEFT JOIN {0} WITH (ReadUnCommitted)", TblFa)
      fromFa.AppendFormat("  ON {0}.Mandant = abaPalettenEtikettenJobs.Mandant", TblFa)
      fromFa.AppendFormat("  AND {0}.BelID = abaPalettenEtikettenJobs.ProdAuftragNr", TblFa)
      whereJob.AppendFormat(" AND (ISNULL({0}.IstBeendet, 0) = 0)", TblFa)
    End If
    ' Only the job ID is selected, which is all that the existence check and the locking loop
    ' need.
    sql.AppendFormat("SELECT PalettenJob " & " FROM abaPalettenEtikettenJobs WITH (ReadUnCommitted)")
    sql.Append(fromFa.ToString())
    sql.AppendFormat(" WHERE {0}", whereJob.ToString())
    Return sql.ToString()
  End Function

  Private Function ActiveJobOnArbeitsplatzExists() As Boolean
    Dim reader As IGenericReader
    reader = Nothing
    Try
      reader = _man.MainDevice.GenericConnection.ExecuteReader(ActiveJobOnArbeitsplatzSelect())
      ' A successful first Read already means at least one active job exists.
      If reader.Read() Then
        If reader.HasRows Then
          Return True
        End If
      End If
      Return False
    Catch ex As Exception
      Throw
    Finally
      ' The reader is disposed in Finally, which also covers the early Return True.
      Tools.DisposeReader(reader)
    End Try
  End Function

  Private Sub ActiveJobOnArbeitsplatzSperren()
    Dim exists As Boolean
    Dim job As EtikettenJob
    Dim gesperrt As Boolean
    Try
      ' Each active job found is locked by its own update command, executed while the reader is
      ' still open.
      Using reader As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(ActiveJobOnArbeitsplatzSelect())
        While reader.Read()
          exists = False
          EtikettenJobDataProvider.EtikettenJobSperrenUpdateCommand(_man, reader.GetInt32("PalettenJob")).ExecuteNonQuery()
        End While
      End Using
    Catch ex As Exception
      Throw
    End Try
  End Sub
#End Region

#Region "Save"
  ''' <summary>
  ''' Aktualisierung der Freigabedaten in der Datenbank.
  ''' </summary>
  ''' <remarks>Verändert.</remarks>
  Private Sub SaveFreigabeStatus()
    ' For a released job, a missing release date defaults to today and a missing releaser to the
    ' current user; an unreleased job keeps its stored values.
    If IstFreigegeben Then
      If Not DateTimeHelper.IsValidDate(Freigabedatum) Then
        Freigabedatum = Today
      End If
      If Info.IsNullOrEmpty(FreigegebenVon) Then
        FreigegebenVon = _man.Benutzer.Name
      End If
    Else
    End If
    ' Status user and time are refreshed on every save, whatever the release state.
    StatusBearbeiter = _man.Benutzer.Name
    StatusDatum = DateTime.Now
    Dim sql As New StringBuilder()
    sql.Append("UPDATE abaPalettenEtikettenJobs")
    ' CShort(True) is -1 in Visual Basic, so release and finished flags are stored as -1 or 0,
    ' which matches the "<> 0" and "= 0" tests in ActiveJobOnArbeitsplatzSelect.
    sql.AppendFormat(" SET IstFreigegeben = {0}", CShort(IstFreigegeben))
    ' An invalid release date is written as NULL instead of a placeholder date.
    If DateTimeHelper.IsValidDate(Freigabedatum) Then
      sql.AppendFormat(", FreigabeDatum = {0}", DateTimeHelper.DateToAdo(Freigabedatum))
    Else
      sql.Append(", FreigabeDatum = NULL")
    End If
    sql.AppendFormat(", FreigegebenVon = {0}", SqlStrings.ToSqlString(FreigegebenVon))
    sql.AppendFormat(", MaschinenNr = {0}", SqlStrings.ToSqlString(Arbeitsplatz))
    sql.AppendFormat(", Ziellager = {0}", SqlStrings.ToSqlString(Ziellager))
    sql.AppendFormat(", ZiellagerplatzID = {0}", ZielLagerplatzId)
    sql.AppendFormat(", IstBeendet = {0}", CShort(IstBeendet))
    sql.AppendFormat(", StatusBearbeiter= {0}", SqlStrings.ToSqlString(StatusBearbeiter))

    If DateTimeHelper.IsValidDate(StatusDatum) Then
      sql.AppendFormat(", StatusDatum= {0}", DateTimeHelper.DateToAdo(StatusDatum, True))
    Else
      sql.Append(", StatusDatum = NULL")
    End If
    ' The update is limited to this client and JobId, so exactly one job row is written.
    sql.AppendFormat(" WHERE Mandant = {0}", _man.Id)
    sql.AppendFormat(" AND PalettenJob = {0}", JobId)
    _man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString())
  End Sub
#End Region

#Region "ReadFaVerursacherVkAdresse"
  Public Sub ReadFaVerursacherVkAdresse()
    Dim rs As IGenericRecordset
    rs = Nothing
    Try
      ' Without a production order there is nothing to look up, and the customer fields stay as
      ' they are.
      If FaId = 0 Then
        Exit Sub
      End If
      rs = _man.MainDevice.GenericConnection.OpenRecordset(FaVerursacherVkSelect(), False)
      ' The customer is taken only when exactly one distinct address row is found; zero rows or
      ' several differing rows leave the fields unchanged.
      If Not (rs.EOF Or rs.BOF) AndAlso rs.RecordCount = 1 Then
        ' A positive A1 address number selects the A1 address block; otherwise the A0 block is
        ' used, while match code and recipient always come from A0.
        If ConversionHelper.ToInt32(rs("A1AdressNr")) > 0 Then
          KundeAdressNummer = ConversionHelper.ToInt32(rs("A1AdressNr"))
          KundeMatchcode = ConversionHelper.ToString(rs("A0Matchcode"))
          Kunde = ConversionHelper.ToString(rs("A0Empfaenger"))
          KundeAnrede = ConversionHelper.ToString(rs("A1Anrede"))
          KundeName1 = ConversionHelper.ToString(rs("A1Name1"))
          KundeName2 = ConversionHelper.ToString(rs("A1Name2"))
          KundeZusatz = ConversionHelper.ToString(rs("A1Zusatz"))
          KundeStrasse = ConversionHelper.ToString(rs("A1Strasse"))
          KundeLand = ConversionHelper.ToString(rs("A1Land"))
          KundePlz = ConversionHelper.ToString(rs("A1PLZ"))
          KundeOrt = ConversionHelper.ToString(rs("A1Ort"))
        Else
          KundeAdressNummer = ConversionHelper.ToInt32(rs("A0AdressNr"))
          KundeMatchcode = ConversionHelper.ToString(rs("A0Matchcode"))
          Kunde = ConversionHelper.ToString(rs("A0Empfaenger"))
          KundeAnrede = ConversionHelper.ToString(rs("A0Anrede"))
          KundeName1 = ConversionHelper.ToString(rs("A0Name1"))
          KundeName2 = ConversionHelper.ToString(rs("A0Name2"))
          KundeZusatz = ConversionHelper.ToString(rs("A0Zusatz"))
          KundeStrasse = ConversionHelper.ToString(rs("A0Strasse"))
          KundeLand = ConversionHelper.ToString(rs("A0Land"))
          KundePlz = ConversionHelper.ToString(rs("A0PLZ"))
          KundeOrt = ConversionHelper.ToString(rs("A0Ort"))
        End If
      End If
    Catch ex As Exception
      Throw
    Finally
      ' The recordset is disposed in Finally on every path, including the early exit.
      Tools.DisposeRecordset(rs)
    End Try
  End Sub
#End Region

#Region "Ladungsträger"
  ''' <summary>
  ''' Lesen der im FA Beleg dem Verbraucher hinterlegten Defaultladungsträgerangaben.
  ''' </summary>
  ''' <remarks>Wird nur lesend benötigt. Keine Sperren erforderlich.</remarks>
  Private Function FaGetDefaultLadungstraeger(ByVal man As Mandant, ByVal faBelId As Integer, ByRef istLaengeManuell As Boolean) As Ladungstraeger
    Dim rs As IGenericRecordset
    Dim cmd As String
    Dim where As StringBuilder
    Dim vkBelPosId As Integer
    Dim ltKuerzel As String
    Dim ltLaenge As Decimal
    rs = Nothing
    Try
      ' Without a production order ID no default carrier is read.
      If faBelId = 0 Then
        Return Nothing
      End If
      ' Both user columns must exist on the sales positions table; if either is missing, Nothing
      ' is returned instead of running a query that would fail.
      If Not DataSchemaHelper.ColumnExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), "KHKVKBelegePositionen", "USER_PalettenLadungstraeger") Then
        Return Nothing
      End If
      If Not DataSchemaHelper.ColumnExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), "KHKVKBelegePositionen", "USER_PalettenLadungstraegerLange") Then
        Return Nothing
      End If
      where = New StringBuilder()
      where.AppendFormat("Mandant = {0}", man.Id)
      ' The cause lookup filters by the job's FaId property, with the same type-0 cause as
      ' FaVerursacherVkSelect.
      where.AppendFormat(" AND BelId = {0}", FaId)
      where.AppendFormat(" AND VerursacherTyp = {0}", 0)
      vkBelPosId = man.MainDevice.GenericConnection.Lookup.GetInt32("VerursacherID", "ELBELORPpsFaBelegeBedarfVerursacher", where.ToString)
      ' Without a positive cause position there is no sales position to read defaults from.
      If Not vkBelPosId > 0 Then
        Return Nothing
      End If
      cmd = "SELECT USER_PalettenLadungstraeger, USER_PalettenLadungstraegerLange FROM KHKVKBelegePositionen WITH(ReadUncommitted) "
      cmd = cmd & " WHERE (KHKVKBelegePositionen.Mandant = " & man.Id & ")"
      cmd = cmd & "  AND (KHKVKBelegePositionen.BelPosID = " & vkBelPosId & ")"
      rs = man.MainDevice.GenericConnection.OpenRecordset(cmd, True)
      ' If no row is found, the code stays Nothing, and the emptiness check below returns Nothing.
      If Not rs.EOF Then
        ltKuerzel = ConversionHelper.ToString(rs("USER_PalettenLadungstraeger"))
        ltLaenge = ConversionHelper.ToDecimal(rs("USER_PalettenLadungstraegerLange"))
      End If
      ' The recordset is closed here right after reading, and Finally disposes it once more.
      Tools.DisposeRecordset(rs)
      If Info.IsNullOrEmpty(ltKuerzel) Then
        Return Nothing
      End If
      Dim tftr As Ladungstraeger
      tftr = LadungstraegerDataProvider.GetLadungstraeger(_man, ltKuerzel)
      ' A non-empty length on the position that differs from the carrier's overrides it and sets
      ' the ByRef flag; for example, carrier 1200 and position 1500 gives Laenge 1500 and
      ' istLaengeManuell True. The flag is never set to False here.
      If Not Info.IsNullOrEmpty(ltLaenge) And tftr.Laenge <> ltLaenge Then
        istLaengeManuell = True
        tftr.Laenge = ltLaenge
      End If

      Return tftr
    Catch ex As Exception
      Throw
    Finally
      Tools.DisposeRecordset(rs)
    End Try
  End Function
#End Region

End Class
