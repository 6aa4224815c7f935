' Imports the pallet records that a labelling applicator writes into staging tables, and turns
' each pending row into a pallet through a label print job. Import holds a multi-user semaphore
' and runs a pre-import hook. It then walks the selected staging rows: it normalises the shipping
' unit, resolves the article, gathers batches and serial numbers from child tables, finds or
' creates a print job via getDruckjobID, runs a per-row hook and calls CreatePalette. Each row is
' written back with its import and error flags, so a failing row stays in the staging table and
' the loop moves on; only an exception that escapes a row ends the run. Print jobs are cached in
' _jobs for the lifetime of the instance, together with their original target storage place, and a
' post-import hook runs once after the loop.
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Erweiterungen.Seriennummern
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten

''' <summary>
''' Klasse für das Importieren von Paletten aus abaPalEtiApplikatorPaletten
''' </summary>
Public Class ApplicatorJob

    ''' <summary>
    ''' Name of the semaphore Import acquires before it touches the staging tables; if the semaphore
    ''' cannot be acquired, Import returns at once.
    ''' </summary>
    Public Const SEMA_NAME_IMPORT_APPLIKATOR As String = "Palettenimport vom Applikator"

    Public Const SEMA_SCHNELLAENDERUNG_PALETI As String = "Paletten-Etikettierung (Schnelländerung)"

    ''' <summary>
    ''' Print jobs keyed by job ID. An entry is added on first use of a job ID and reused by later
    ''' rows and later Import calls on the same instance. The cached job keeps its Errors between
    ''' rows, which is why the CreatePalette failure path clears them.
    ''' </summary>
    Dim _jobs As New Dictionary(Of Integer, EtikettenJob)
    ''' <summary>
    ''' Target storage place each cached job had when it was first read. Rows without their own
    ''' PlatzID restore this value, so one row's override does not carry over to later rows that use
    ''' the same job.
    ''' </summary>
    Dim _jobZielLagerplatzIds As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Collects hook errors, cancel messages and exceptions logged by Import. Import only appends
    ''' to it and never clears it, so entries accumulate over several calls; per-row problems go
    ''' into the staging row's Meldungen instead.
    ''' </summary>
    Private _errors As ApplicationStateInfo

    ''' <summary>
    ''' Passed to EtikettenJob.Initialize for every job that Import creates or reads.
    ''' </summary>
    Private _silentMode As Boolean = True
    Private _palettenCreated As PalettenCollection
    ''' <summary>
    ''' Set to the current time in Import's Finally block, whether the run completed or ended with
    ''' an exception.
    ''' </summary>
    Private _lastReset As DateTime

    ''' <summary>
    ''' Raised once with 0 of N before the loop, then once per staging row with the number of rows
    ''' already handled. For N rows the last report therefore shows N-1 of N.
    ''' </summary>
    Public Event Progress As EventHandler(Of Integration.ProgressEventArgs)
    ''' <summary>
    ''' Raised for each staging row that reaches the end of processing, including rows whose per-row
    ''' error list set IstFehler. It carries the final shipping unit and document year.
    ''' </summary>
    Public Event PaletteCreated As EventHandler(Of PaletteCreatedEventArgs)

    ''' <summary>
    ''' Fehler bzw. Warnungen
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            Return _errors
        End Get
    End Property

    Public Property SilentMode() As Boolean
        Get
            Return _silentMode
        End Get
        Set(value As Boolean)
            If Object.Equals(value, _silentMode) Then
                Exit Property
            End If
            _silentMode = value
        End Set
    End Property

    Public Sub New()
        _errors = New ApplicationStateInfo()
    End Sub

    ''' <summary>
    ''' Importiert Daten aus den Applikator-Tabellen
    ''' </summary>
    ''' <param name="man">Mandant</param>
    Public Sub Import(man As Mandant)

        Dim sql As New System.Text.StringBuilder()
        Dim sqlLookup As New System.Text.StringBuilder()
        Dim recPaletten As IGenericRecordset = Nothing

        'Semaphore
        Dim semName As String = SEMA_NAME_IMPORT_APPLIKATOR
        ' The semaphore must be released on every exit: both the early hook-cancel exit and the
        ' Finally block call DisposeSemaphore.
        Dim sema As Renlarex.Core.MultiUser.Semaphore = man.MultiUserServiceMain.AquireSemaphore(semName, String.Empty, Renlarex.Core.MultiUser.SemaphoreLockMode.SharedExclusiveTransaction)

        ' When the semaphore cannot be obtained, Import returns without adding to Errors or
        ' raising events.
        If sema.Failed Then Exit Sub

        'Paletten importieren

        Dim Versandeinheit As String, Belegjahr As Int16, Herstellungsdatum As DateTime
        Dim ProdAuftragNr As Integer, DruckjobID As Integer
        Dim Artikelnummer As String, AuspraegungID As Integer, MaschinenNr As String
        Dim Charge As String, Verfallsdatum As DateTime, LfdNummerInFA As String
        Dim IstAnbruchPalette As Boolean
        Dim Ladungstraeger As String, Lagentrenner As String
        Dim MengeHandelseinheiten As Decimal, MengeVerbrauchereinheiten As Decimal
        Dim MengeRE As Decimal, DezimalstellenRE As Int16, UmrechnungHE As Decimal
        Dim AnzahlIEKartonProLage As Integer, AnzahlLagen As Integer
        Dim SchichtID As Integer
        Dim bImportieren As Boolean
        Dim bHandscan As Boolean
        Dim applJob As EtikettenJob


        ' 20171127+
        Dim bStopp As Boolean = Nothing

        ' bStopp starts as Nothing, which for a Boolean is False, so the pre-import hook always
        ' runs.
        If bStopp = False Then

            ' The pre-import hook gets a context without a row, job or lists. Its errors are
            ' copied into Errors, and a cancel that brings no error of its own still records error
            ' 25020, so the abort stays visible to the caller.
            Dim GarritixContextAppl As New GARRITIXContextApplicator(Me, True)
            man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(Integration.abaEnum.abaGarritixListId.Applikator_Import_Paletten_vor), GarritixContextAppl)
            If GarritixContextAppl.Errors.Count > 0 Then GarritixContextAppl.Errors.CopyTo(Errors)
            If GarritixContextAppl.Cancel Then
                If GarritixContextAppl.Errors.Count = 0 Then
                    Errors.AppendError(25020, My.Resources.ErrAbbruchAusCommonMethod)
                End If
                bStopp = True
            End If

        End If

        ' A cancelled pre-import hook releases the semaphore here, because the Try/Finally that
        ' normally releases it has not been entered yet.
        If bStopp = True Then
            Tools.DisposeSemaphore(sema)
            Exit Sub
        End If
        ' 20171127-


        sqlLookup = New System.Text.StringBuilder
        ' A pending row is either never imported, or flagged as changed with the change not yet
        ' imported. Both branches require IstFehler = 0, so a row once marked as failed is not
        ' selected again until that flag is reset elsewhere. The code writes -1 as the stored True
        ' value.
        sqlLookup.Append("((IstImportiert = 0) AND (IstFehler = 0))")
        sqlLookup.Append(" OR ((IstGeaendert = -1) AND (IstAenderungImportiert = 0) AND (IstFehler = 0))")
        ' The count only feeds the progress events; the SELECT below reuses the same filter
        ' string.
        Dim AnzahlPaletten As Integer = man.MainDevice.GenericConnection.Lookup.RowCount("abaPalEtiApplikatorPaletten", sqlLookup.ToString)

        If AnzahlPaletten > 0 Then RaiseEvent Progress(Me, New Integration.ProgressEventArgs(0, 0, 0, AnzahlPaletten, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.StatusPalettenVerarbeiten)))

        sql = New System.Text.StringBuilder
        sql.AppendFormat("SELECT * FROM abaPalEtiApplikatorPaletten WHERE {0} ", sqlLookup.ToString)

        recPaletten = Nothing

        _palettenCreated = New PalettenCollection(man, Nothing, Me.Errors)

        Try

            ' Every path through the loop, including each Continue Do, calls Update and then
            ' MoveNext on this recordset. This writes the row's flags back and keeps the loop from
            ' repeating the same row.
            recPaletten = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString, False)

            Dim intZaehler As Integer = 0

            Dim VersandeinheitOrg As String = String.Empty

            ' Each pass handles one staging row; the variables declared above are reused across
            ' passes and are reassigned per row, except where noted.
            Do While recPaletten.EOF = False

                RaiseEvent Progress(Me, New Integration.ProgressEventArgs(0, 0, intZaehler, AnzahlPaletten, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.StatusPalettenVerarbeiten)))
                intZaehler += 1

                ' Collects non-fatal problems of this row, such as batch insertion errors or a
                ' missing parent pallet. Unlike the early-exit paths, these do not stop pallet
                ' creation; they only set IstFehler and Meldungen at the end.
                Dim appStateInfo As New ApplicationStateInfo
                Dim skipGarritixApplikator As Boolean = False

                bImportieren = False

                ' The raw value is kept because the batch and serial child tables are keyed by the
                ' shipping unit exactly as the applicator wrote it, before any check character is
                ' added or any number conversion is done.
                VersandeinheitOrg = ConversionHelper.ToString(recPaletten("Versandeinheit"))

                Versandeinheit = ConversionHelper.ToString(recPaletten("Versandeinheit"))
                ' There are three cases. A 17-character value gets a computed check character
                ' appended. A shorter value is treated as a pallet number and converted to a
                ' shipping unit. A longer value is used as it stands.
                If Versandeinheit.Length = 17 Then
                    'EAN ohne Prüfzeichen
                    Dim prüfzeichen As String = String.Empty
                    BasicFunctions.EANPruefzifferCalc(Versandeinheit, prüfzeichen)

                    Versandeinheit = String.Format("{0}{1}", Versandeinheit, prüfzeichen)
                ElseIf Versandeinheit.Length < 17 Then
                    'Paletti-ID? --> Versandeinheit ermitteln
                    Dim PalettiID As Integer = 0

                    ' An empty value, or one whose integer conversion gives 0, draws the next
                    ' pallet number for the row's machine. For example, "42" keeps pallet number
                    ' 42, while "" gets a fresh number.
                    If String.IsNullOrEmpty(Versandeinheit) Then
                        'nächste Paletti-ID verwenden
                        PalettiID = BasicFunctions.GetNextPalettennummer(man, ConversionHelper.ToInt16(recPaletten("MaschinenNr")), Nothing, True, Errors)

                    Else
                        PalettiID = ConversionHelper.ToInt32(Versandeinheit)

                        If PalettiID = 0 Then
                            PalettiID = BasicFunctions.GetNextPalettennummer(man, ConversionHelper.ToInt16(recPaletten("MaschinenNr")), Nothing, True, Errors)
                        End If
                    End If
                    'wenn der Applikator eine ID mitliefert, nehmen wir diese
                    Versandeinheit = BasicFunctions.PalettenID2Versandeinheit(man, PalettiID, 0)
                End If
                ' A row without a document year uses ManJahr, so the later lookups and UPDATE
                ' statements keyed by shipping unit and year have a year to match.
                Belegjahr = ConversionHelper.ToInt16(recPaletten("Belegjahr"))
                If Belegjahr = 0 Then
                    Belegjahr = Integration.BasicFunctions.ManJahr
                End If
                Herstellungsdatum = ConversionHelper.ToDateTime(recPaletten("Herstellungsdatum"))


                ' SchichtID is declared outside the loop, so for a row with an invalid production
                ' date it keeps the previous row's shift, or 0 on the first row.
                If DateTimeHelper.IsValidDateTime(Herstellungsdatum) Then
                    SchichtID = Schicht.GetSchichtId(man, Herstellungsdatum)
                End If
                ProdAuftragNr = ConversionHelper.ToInt32(recPaletten("ProdAuftragNr"))
                Artikelnummer = ConversionHelper.ToString(recPaletten("Artikelnummer"))

                sqlLookup = New System.Text.StringBuilder
                sqlLookup.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(Artikelnummer))
                ' The applicator may send an EAN instead of an article number. If no article of
                ' this client has the value, it is looked up as EANNummer in the variants table
                ' and replaced by that variant's article number.
                If Not man.MainDevice.GenericConnection.Lookup.RowExists("Artikelnummer", "ELBELORArtikel WITH (ReadUnCommitted)", sqlLookup.ToString) Then
                    'EANNummer statt Artikelnummer
                    sqlLookup = New System.Text.StringBuilder
                    sqlLookup.AppendFormat("Mandant = {0} AND EANNummer = {1}", man.Id, SqlStrings.ToSqlString(Artikelnummer))
                    Artikelnummer = man.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer", "ELBELORArtikelVarianten WITH (ReadUncommitted)", sqlLookup.ToString)
                End If


                AuspraegungID = ConversionHelper.ToInt32(recPaletten("AuspraegungID"))
                MaschinenNr = ConversionHelper.ToString(recPaletten("MaschinenNr"))
                LfdNummerInFA = ConversionHelper.ToString(recPaletten("LfdNummerInFA"))
                IstAnbruchPalette = ConversionHelper.ToBoolean(recPaletten("IstAnbruchPalette"))
                bHandscan = ConversionHelper.ToBoolean(recPaletten("IstGeaendert"))
                Ladungstraeger = ConversionHelper.ToString(recPaletten("Ladungstraeger"))
                Lagentrenner = ConversionHelper.ToString(recPaletten("Lagentrenner"))
                MengeRE = 0
                UmrechnungHE = 0
                ' These raw quantities feed the base quantity below; further down the variables
                ' are overwritten with the job-relative values.
                MengeHandelseinheiten = ConversionHelper.ToDecimal(recPaletten("MengeHandelseinheiten"))
                MengeVerbrauchereinheiten = ConversionHelper.ToDecimal(recPaletten("MengeVerbrauchereinheiten"))

                sqlLookup.Remove(0, sqlLookup.Length)
                sqlLookup.AppendFormat("(Mandant = {0})", man.Id)
                sqlLookup.AppendFormat(" AND (Artikelnummer = {0})", SqlStrings.ToSqlString(Artikelnummer))

                ' The trade-unit factor and decimal places come from the article. A missing or
                ' zero factor becomes 1, so the conversion below never receives a factor of 0.
                UmrechnungHE = man.MainDevice.GenericConnection.Lookup.GetDecimal("USER_UmrechnungHandelseinheit", "ELBELORArtikel", sqlLookup.ToString, Decimal.Zero)
                DezimalstellenRE = man.MainDevice.GenericConnection.Lookup.GetInt16("DezimalstellenBasis", "ELBELORArtikel", sqlLookup.ToString, 0)
                If UmrechnungHE = Decimal.Zero Then
                    UmrechnungHE = 1
                End If

                ' MengeRE is the base quantity derived from the trade units; it can still be
                ' raised below by the batch total or by the serial count.
                MengeRE = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(MengeHandelseinheiten, UmrechnungHE, True, DezimalstellenRE, 0)

                AnzahlIEKartonProLage = ConversionHelper.ToInt32(recPaletten("AnzahlIEKartonProLage"))
                AnzahlLagen = ConversionHelper.ToInt32(recPaletten("AnzahlLagen"))
                Charge = ConversionHelper.ToString(recPaletten("Charge"))
                Verfallsdatum = ConversionHelper.ToDateTime(recPaletten("Verfallsdatum"))
                'Anzahlen muessen in ME stimmen
                'MengeRE, wenn in HE im System vorhanden, ansonsten in ME
                Dim MengeVon_Chargen As Decimal = Decimal.Zero

                ' Batch user fields are fetched for each row and filled from same-named columns of
                ' the staging row; child batch rows below overwrite them per batch. Exceptions are
                ' swallowed, so a column that cannot be read leaves the remaining fields as they
                ' were.
                Dim userProperites As UserDefinedFieldCollection = man.UserDefinedFieldManager.GetUserDefinedFields("Charge")
                Try
                    For Each oProperty As UserDefinedField In userProperites
                        If recPaletten.Contains(oProperty.Name) Then
                            oProperty.Value = recPaletten(oProperty.Name)
                        End If
                    Next
                Catch ex As Exception

                End Try

                'Chargenliste
                Dim chargen As New ChargenCollection

                ' A batch on the staging row means one batch that carries the whole MengeRE.
                ' Otherwise the batches come from the child table and their quantities are summed.
                If Not String.IsNullOrEmpty(Charge) Then
                    Dim chargenItem As New belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenItem(man, Artikelnummer, AuspraegungID, Charge)
                    With chargenItem
                        .Verfallsdatum = Verfallsdatum
                        .ErstelltDatum = Herstellungsdatum
                        .MaschinenNr = MaschinenNr
                        .FaBelID = ProdAuftragNr
                        .SchichtID = SchichtID
                    End With

                    ' Inserts the batch into master data only if it is missing. Its problems go
                    ' into this row's list and mark the row, but the pallet is still created.
                    mInsertCharge(man, chargenItem, appStateInfo, userProperites)

                    Dim chrg = New Charge
                    chrg.Charge = Charge
                    chrg.Menge = MengeRE
                    chargen.Add(chrg)

                Else

                    sql = New System.Text.StringBuilder
                    sql.Append("SELECT *")
                    sql.Append(" FROM abaPalEtiApplikatorPalChargen WITH (ReadUnCommitted)")
                    '20150522
                    sql.AppendFormat(" WHERE (Versandeinheit = {0})", SqlStrings.ToSqlString(VersandeinheitOrg))
                    Dim recCharge As IGenericRecordset = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString, False)
                    Try

                    ' Testing BOF as well ends the loop at once when the child query returns no
                    ' rows.
                    Do Until recCharge.EOF Or recCharge.BOF

                        Try
                            For Each oProperty As UserDefinedField In userProperites
                                If recCharge.Contains(oProperty.Name) Then
                                    oProperty.Value = recCharge(oProperty.Name)
                                End If
                            Next
                        Catch ex As Exception

                        End Try

                        ' Each child batch is created for the pallet's article and characteristic
                        ' with its own expiry date, while creation date, machine, order and shift
                        ' come from the staging row.
                        Dim chargenItem As New belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenItem(man, Artikelnummer, AuspraegungID, ConversionHelper.ToString(recCharge("Charge")))
                        With chargenItem
                            .Verfallsdatum = ConversionHelper.ToDateTime(recCharge("Verfallsdatum"))
                            .ErstelltDatum = Herstellungsdatum
                            .MaschinenNr = MaschinenNr
                            .FaBelID = ProdAuftragNr
                            .SchichtID = SchichtID
                        End With

                        mInsertCharge(man, chargenItem, appStateInfo, userProperites)

                        ' The batch entry keeps the child row's quantity, display index and
                        ' running numbers for CreatePalette.
                        Dim chrg = New Charge() With {.Charge = ConversionHelper.ToString(recCharge("Charge")), .Menge = ConversionHelper.ToDecimal(recCharge("Menge")),
                            .AnzeigeIndex = ConversionHelper.ToInt32(recCharge("AnzeigeIndex")), .LfdNummerInCharge = ConversionHelper.ToInt32(recCharge("LfdNummerInCharge")),
                            .LfdNummerInArtikelCharge = ConversionHelper.ToInt32(recCharge("LfdNummerInArtikelCharge"))}

                        chargen.Add(chrg)

                        ' Running total that is compared with MengeRE below; for example, child
                        ' rows of 4 and 7 give 11.
                        MengeVon_Chargen += ConversionHelper.ToDecimal(recCharge("Menge"))

                        recCharge.MoveNext()
                    Loop

                    Finally
                        recCharge.Close()
                        recCharge = Nothing
                    End Try
                End If

                ' The pallet quantity is at least the batch total: MengeRE 10 with batches summing
                ' to 11 becomes 11. In the single-batch case the total stays 0, so nothing
                ' changes.
                If MengeRE < MengeVon_Chargen Then
                    MengeRE = MengeVon_Chargen
                End If

                Dim sn As New Integration.SeriennummernCollection

                sql = New System.Text.StringBuilder()
                sql.Append("SELECT * FROM abaPalEtiApplikatorPalSerienNr WITH (ReadUnCommitted)")
                '20150522
                sql.AppendFormat(" WHERE (Versandeinheit = {0})", SqlStrings.ToSqlString(VersandeinheitOrg))
                ' Serial numbers are read from their child table by the raw shipping unit. Each
                ' one is tagged with the article and with this row's production date, order,
                ' machine and shift.
                Using sn_Records As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString())
                    Do While sn_Records.Read

                        Dim Seriennummer = New Integration.Seriennummer(man, sn_Records.GetString("SerienNr")) With {.Artikelnummer = Artikelnummer}

                        Try
                            For Each oProperty As UserDefinedField In Seriennummer.UserProperties
                                If sn_Records.Contains(oProperty.Name) Then
                                    oProperty.Value = sn_Records(oProperty.Name)
                                End If
                            Next
                        Catch ex As Exception

                        End Try

                        Seriennummer.UserDefinedProperty("USER_ErstelltDatum") = Herstellungsdatum
                        Seriennummer.UserDefinedProperty("USER_FaBelID") = ProdAuftragNr
                        Seriennummer.UserDefinedProperty("USER_MaschinenNr") = MaschinenNr
                        Seriennummer.UserDefinedProperty("USER_SchichtID") = SchichtID
                        Seriennummer.UserDefinedProperty("USER_Schichtnummer") = Basic.BasicFunctions.CurrentSchichtNummer(man, SchichtID)

                        sn.Add(Seriennummer)

                    Loop

                End Using

                'Anzahl Seriennummern maximal als Anzahl-RE übernehmen
                If MengeRE < sn.Count Then
                    ' For example, a quantity of 11 with 15 serial rows becomes 15.
                    MengeRE = sn.Count
                End If

                'Druckjob ermitteln
                DruckjobID = getDruckjobID(man, MaschinenNr, ProdAuftragNr, Artikelnummer, AuspraegungID)
                ' No open job fits the machine, order and article, so a temporary job is created
                ' and saved. bImportieren records this, so later paths end the job with Beenden.
                ' getDruckjobID excludes temporary jobs, so such a job is never found again by a
                ' lookup.
                If DruckjobID = 0 Then
                    bImportieren = True
                    applJob = New EtikettenJob
                    applJob.Initialize(man, _silentMode)
                    ' An article that the new job rejects fails only this row, with the job's
                    ' messages stored in Meldungen.
                    If Not applJob.SetArtikel(Artikelnummer, AuspraegungID) Then
                        recPaletten("IstFehler") = -1
                        recPaletten("Meldungen") = applJob.Errors.GetDescriptionSummary
                        recPaletten.Update()
                        recPaletten.MoveNext()
                        Continue Do
                    End If
                    applJob.IstTemporaer = True
                    applJob.Arbeitsplatz = MaschinenNr
                    applJob.ArbeitsplatzAktiv = MaschinenNr
                    applJob.FaId = ProdAuftragNr
                    If applJob.Save() Then
                        DruckjobID = applJob.JobId
                    End If
                End If
                ' Reached when saving the temporary job did not yield a job ID.
                If DruckjobID = 0 Then
                    recPaletten("IstFehler") = -1
                    recPaletten("Meldungen") = My.Resources.ErrorGetDruckJob
                    recPaletten.Update()
                    recPaletten.MoveNext()
                    Continue Do
                End If

                ' A job is read once per job ID and then served from the cache. A freshly saved
                ' temporary job is read back here like any other job.
                If _jobs.ContainsKey(DruckjobID) Then
                    applJob = _jobs(DruckjobID)
                Else
                    applJob = New EtikettenJob
                    applJob.Initialize(man, _silentMode)
                    applJob.Read(DruckjobID)
                    _jobs.Add(DruckjobID, applJob)
                    _jobZielLagerplatzIds.Add(DruckjobID, applJob.ZielLagerplatzId)
                End If

                ' Errors left on the job, for example from reading it, fail the row with the
                ' generic print-job message before any pallet work starts.
                If applJob.Errors.NumberOfErrors > 0 Then
                    'nächstes Label bearbeiten
                    recPaletten("IstFehler") = -1
                    recPaletten("Meldungen") = My.Resources.ErrorGetDruckJob
                    recPaletten.Update()
                    recPaletten.MoveNext()
                    Continue Do
                End If


                ' A positive PlatzID overrides the job's target place for this row only. Otherwise
                ' the value stored when the job was first cached is restored.
                If ConversionHelper.ToInt32(recPaletten("PlatzID")) > 0 Then
                    applJob.ZielLagerplatzId = (ConversionHelper.ToInt32(recPaletten("PlatzID")))
                Else
                    applJob.ZielLagerplatzId = _jobZielLagerplatzIds(DruckjobID)
                End If

                Charge = ConversionHelper.ToString(recPaletten("Charge"))
                Verfallsdatum = ConversionHelper.ToDateTime(recPaletten("Verfallsdatum"))

                IstAnbruchPalette = ConversionHelper.ToBoolean(recPaletten("IstAnbruchPalette"))
                ' Quantities and layer counts are passed on only when they are nonzero and differ
                ' from the job's own value; otherwise 0 is used.
                If ConversionHelper.ToDecimal(recPaletten("MengeHandelseinheiten")) <> applJob.MengeartHandelseinheit And ConversionHelper.ToDecimal(recPaletten("MengeHandelseinheiten")) <> Decimal.Zero Then
                    MengeHandelseinheiten = ConversionHelper.ToDecimal(recPaletten("MengeHandelseinheiten"))
                Else
                    MengeHandelseinheiten = Decimal.Zero
                End If
                If ConversionHelper.ToDecimal(recPaletten("MengeVerbrauchereinheiten")) <> applJob.MengeartVerbrauchereinheit And ConversionHelper.ToDecimal(recPaletten("MengeVerbrauchereinheiten")) <> Decimal.Zero Then
                    MengeVerbrauchereinheiten = ConversionHelper.ToDecimal(recPaletten("MengeVerbrauchereinheiten"))
                Else
                    MengeVerbrauchereinheiten = Decimal.Zero
                End If


                If ConversionHelper.ToInt32(recPaletten("AnzahlIEKartonProLage")) <> applJob.AnzahlIEKartonProLage And ConversionHelper.ToInt32(recPaletten("AnzahlIEKartonProLage")) <> 0 Then
                    AnzahlIEKartonProLage = ConversionHelper.ToInt32(recPaletten("AnzahlIEKartonProLage"))
                Else
                    AnzahlIEKartonProLage = 0
                End If
                ' For example, if the job has AnzahlLagen 5, a row value of 5 or 0 gives 0, and a
                ' row value of 6 gives 6.
                If ConversionHelper.ToInt32(recPaletten("AnzahlLagen")) <> applJob.AnzahlLagen And ConversionHelper.ToInt32(recPaletten("AnzahlLagen")) <> 0 Then
                    AnzahlLagen = ConversionHelper.ToInt32(recPaletten("AnzahlLagen"))
                Else
                    AnzahlLagen = 0
                End If

                Dim bEtikett_HS_Abn_setzen As Boolean = False
                ' Only a setting value of 1 turns on the flag passed as CreatePalette's second
                ' argument; 0 and any other value leave it False.
                Dim iEtikettenjobBeendenAufruf As Integer = man.PropertyManager.PropertiesAllUsers.GetInt32(250203942, 0)

                If iEtikettenjobBeendenAufruf = 0 Then

                ElseIf iEtikettenjobBeendenAufruf = 1 Then
                    bEtikett_HS_Abn_setzen = True
                End If

                ' ApplikatorPaletten user fields are copied from same-named staging columns. A
                ' column that is missing or fails to convert is skipped, leaving that field
                ' unchanged.
                Dim userPropertiesEtikettApplikator As UserDefinedFieldCollection = man.UserDefinedFieldManager.GetUserDefinedFields("ApplikatorPaletten")
                For Each oProperty As UserDefinedField In userPropertiesEtikettApplikator
                    Try
                        oProperty.Value = recPaletten(oProperty.Name)
                    Catch ex As Exception

                    End Try

                Next
                Dim oLadungstraeger As Ladungstraeger = Nothing
                ' The load carrier and layer separator codes are resolved to master records with a
                ' factor of 1 and their calculation type set. An empty code passes Nothing to
                ' CreatePalette.
                If Not Info.IsNullOrEmpty(Ladungstraeger) Then
                    oLadungstraeger = LadungstraegerDataProvider.GetLadungstraeger(man, Ladungstraeger)
                    oLadungstraeger.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.Ladungstraeger
                    oLadungstraeger.AnzahlFaktor = 1
                End If

                Dim oLagentrenner As LadungstraegerCollection = Nothing
                If Not Info.IsNullOrEmpty(Lagentrenner) Then
                    oLagentrenner = New LadungstraegerCollection
                    Dim oLagentrennerItem As Ladungstraeger = Nothing
                    oLagentrennerItem = LadungstraegerDataProvider.GetLadungstraeger(man, Lagentrenner)
                    oLagentrennerItem.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.Lagentrenner
                    oLagentrennerItem.AnzahlFaktor = 1
                    oLagentrenner.AddLagentrenner(man, oLagentrennerItem)
                End If

                ' skipGarritixApplikator is reset for every record, so the per-record hook runs each
                ' time. A cancel fails only the current row.
                If Not skipGarritixApplikator Then

                    ' The per-row hook sees the staging row, the job, the batch list and the
                    ' serials before the pallet is created. Its errors are copied into Errors. On
                    ' cancel, a temporary job is ended and the row stores the hook's messages.
                    Dim GarritixContextAppl As New GARRITIXContextApplicator(Me, True, recPaletten, applJob, chargen, sn)
                    man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(Integration.abaEnum.abaGarritixListId.Applikator_Import_Paletten), GarritixContextAppl)
                    If GarritixContextAppl.Errors.Count > 0 Then GarritixContextAppl.Errors.CopyTo(Errors)
                    If GarritixContextAppl.Cancel Then
                        If GarritixContextAppl.Errors.Count = 0 Then
                            Errors.AppendError(25020, My.Resources.ErrAbbruchAusCommonMethod)
                        End If
                        skipGarritixApplikator = True
                        If bImportieren Then applJob.Beenden()
                        recPaletten("IstFehler") = -1
                        recPaletten("Meldungen") = GarritixContextAppl.Errors.GetDescriptionSummary()
                        recPaletten.Update()
                        recPaletten.MoveNext()
                        Continue Do
                    End If

                End If

                ' For a production order, that order's user fields are merged into the
                ' ApplikatorPaletten collection. Definitions missing from it are cloned in, and
                ' every value is taken from the order row, overwriting a staging value of the same
                ' name.
                If ProdAuftragNr > 0 Then

                    '20161121
                    Dim Userprop_Fertigungsauftrag As UserDefinedFieldCollection = man.UserDefinedFieldManager.GetUserDefinedFields("Fertigungsauftrag")

                    Dim sqlFA As New System.Text.StringBuilder()

                    sqlFA.Append("SELECT * FROM KHKPPSFaBelege ")
                    sqlFA.AppendFormat(" WHERE Mandant = {0} AND BelId = {1}", man.Id, ProdAuftragNr)
                    Using sn_Records As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlFA.ToString())
                        Do While sn_Records.Read

                            For Each oProperty As UserDefinedField In Userprop_Fertigungsauftrag

                                If Not userPropertiesEtikettApplikator.Contains(oProperty.Name) Then
                                    userPropertiesEtikettApplikator.Add(oProperty.Clone)
                                End If

                                userPropertiesEtikettApplikator(oProperty.Name).Value = sn_Records(oProperty.Name)


                            Next

                        Loop
                    End Using
                End If

                ' The merged field collection is passed twice, once for each user-field parameter
                ' of CreatePalette.
                If Not applJob.CreatePalette(True, bEtikett_HS_Abn_setzen, Versandeinheit, Belegjahr, Herstellungsdatum, chargen, sn.ToSeriennummernEintragCollection, _
                                            MengeRE, AnzahlIEKartonProLage, AnzahlLagen, IstAnbruchPalette, LfdNummerInFA, SchichtID, _
                                            oLadungstraeger, oLagentrenner, userPropertiesEtikettApplikator, userPropertiesEtikettApplikator) Then

                    recPaletten("IstFehler") = -1
                    recPaletten("Meldungen") = applJob.Errors.GetDescriptionSummary
                    ' Clearing the cached job's errors keeps this failure from tripping the job
                    ' error check on later rows that reuse the same job.
                    applJob.Errors.Clear()
                    If bImportieren Then applJob.Beenden()
                    recPaletten.Update()
                    recPaletten.MoveNext()
                    Continue Do
                End If

                Try
                    ' Serials are saved as master items only after CreatePalette has succeeded.
                    ' Any exception marks the row failed with the exception's message.
                    For Each Seriennummer As Integration.Seriennummer In sn
                        Dim eintragItem = New SeriennummernItem(man, Seriennummer.Artikelnummer, AuspraegungID, Seriennummer.Seriennummer)
                        SeriennummernItemDataProvider.Save(man, eintragItem)
                    Next
                Catch ex As Exception
                    recPaletten("IstFehler") = -1
                    recPaletten("Meldungen") = ex.Message
                    applJob.Errors.Clear()
                    If bImportieren Then applJob.Beenden()
                    recPaletten.Update()
                    recPaletten.MoveNext()
                    Continue Do
                End Try


                ' 25.11.2015+
                ' Wenn Spalte VaterVersandeinheit in Tabelle abaPalEtiApplikatorPaletten existiert 

                If recPaletten.Contains("VaterVersandeinheit") Then

                    ' Wert der VaterVersandeinheit aus der Datentabelle von Applikator befüllt

                    If Not String.IsNullOrEmpty(ConversionHelper.ToString(recPaletten("VaterVersandeinheit"))) And ConversionHelper.ToString(recPaletten("VaterVersandeinheit")) <> "0" Then

                        ' A parent is linked only when the column exists and holds something other
                        ' than empty or "0". The parent must already exist for the same document
                        ' year; otherwise error 25020 goes into the row's list and the link is not
                        ' written.
                        Dim oPalettenManager As PalettenManager = New PalettenManager(man, New belnetor.OfficeLine.Integration.Paletten.BehaviorConfiguration(), True)

                        ' Benötigte VaterVersandeinheit soll bereits in Tabelle abaPaletten zur Verfügung stehen

                        'Suche nach der aktuellen VaterVersandeinheit
                        Dim paletteVater As Palette = oPalettenManager.GetPaletteStamm(ConversionHelper.ToString(recPaletten("VaterVersandeinheit")), Belegjahr)

                        If paletteVater Is Nothing Then
                            appStateInfo.AppendError(25020, My.Resources.ErrorVaterNotFound)
                        Else

                            sql = New System.Text.StringBuilder
                            ' The link is written directly into the pallet table, matching this
                            ' pallet by shipping unit, document year and client.
                            sql.AppendFormat("UPDATE abaPaletten SET VaterVersandeinheit = {0}, VaterBelegJahr = {1}", SqlStrings.ToSqlString(paletteVater.Versandeinheit), paletteVater.Belegjahr)
                            sql.AppendFormat(" WHERE Versandeinheit = {0} AND BelegJahr = {1} AND Mandant = {2}", SqlStrings.ToSqlString(Versandeinheit), Belegjahr, man.Id)
                            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

                        End If


                    End If

                    ' 25.11.2015-

                End If


                ' Hinweis aus der Datentabelle von Applikator befüllt
                If recPaletten.Contains("USER_Hinweis") Then

                    sql = New System.Text.StringBuilder
                    ' When the staging table has a USER_Hinweis column, its value replaces the
                    ' pallet's long text, whatever that value is.
                    sql.AppendFormat("UPDATE abaPaletten SET Langtext = {0}", SqlStrings.ToSqlString(ConversionHelper.ToString(recPaletten("USER_Hinweis"))))
                    sql.AppendFormat(" WHERE Versandeinheit = {0} AND BelegJahr = {1} AND Mandant = {2}", SqlStrings.ToSqlString(Versandeinheit), Belegjahr, man.Id)
                    man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

                End If

                ' 20160322 für abaPaletten: Gedruckt: Datum und Uhrzeit jener Systemzeit setzen, in deren Zeitbereich sich der Erstelltzeitpunkt der Palette befindet.
                PalettenDataProvider.GedrucktDatumSetzen(man, Versandeinheit, Belegjahr, Herstellungsdatum)

                ' Import einer selbstgescannten Palette
                ' Bei dieser soll das Flag USER_GescanntDatum auf die Erstellzeit von dieser gesetzt werden.
                If mbArbeitsplatzFertigscannen(man, MaschinenNr) Then

                    ' 20170706
                    Dim bIgnoreVerarbeiten As Boolean = False

                    Try
                        ' A missing USER_IgnoreVerarbeiten column throws and is treated as False,
                        ' so in that case the scanned date is set.
                        bIgnoreVerarbeiten = ConversionHelper.ToBoolean(recPaletten("USER_IgnoreVerarbeiten"))
                    Catch ex As Exception

                    End Try

                    If bIgnoreVerarbeiten = False Then
                        ' 20160322
                        PalettenDataProvider.GescanntDatumSetzen(man, Versandeinheit, Belegjahr, Herstellungsdatum)

                    End If

                End If

                ' The row is marked imported even when this row's list holds errors. Those errors
                ' only set IstFehler and a formatted message naming the raw shipping unit.
                recPaletten("IstImportiert") = -1
                If ConversionHelper.ToBoolean(recPaletten("IstGeaendert")) = True Then
                    recPaletten("IstAenderungImportiert") = -1
                End If
                If appStateInfo.NumberOfErrors > 0 Then
                    recPaletten("IstFehler") = -1
                    recPaletten("Meldungen") = String.Format(My.Resources.ErrorPaletteApplikatorImportFehlgeschlagen, BasicFunctions.FormatVersandeinheit(man, VersandeinheitOrg), appStateInfo.GetDescriptionSummary())
                Else
                    recPaletten("IstFehler") = 0
                End If

                'nicht beendete Etiketten-Jobs nachbearbeiten
                If bImportieren Then
                    ' A temporary job created for this row is ended here, after the pallet work
                    ' and before the row is written back.
                    applJob.Beenden()
                    applJob = Nothing
                End If
                recPaletten.Update()

                ' 20170810+

                RaiseEvent PaletteCreated(Me, New PaletteCreatedEventArgs(Versandeinheit, Belegjahr))

                ' 20170810-
                recPaletten.MoveNext()
            Loop


            Dim garritixApplikator_Final As Boolean = True
            Dim GarritixContextAppl_Finally As New GARRITIXContextApplicator(Me, False)
            ' The post-import hook runs once after the loop, with a context that carries no row
            ' data. Its errors are copied into Errors, and its Cancel flag is not evaluated.
            man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(Integration.abaEnum.abaGarritixListId.Applikator_Import_Paletten_nach), GarritixContextAppl_Finally)

            If GarritixContextAppl_Finally.Errors.Count > 0 Then GarritixContextAppl_Finally.Errors.CopyTo(Errors)

        Catch ex As Exception
            ' An exception outside the per-row catches ends the whole run. Rows already updated
            ' keep their flags, and the exception is logged into Errors.
            Tools.LogError(ex, Errors)
        Finally
            ' Recordset and semaphore are released on every path once the Try has been entered.
            Tools.DisposeRecordset(recPaletten)
            Tools.DisposeSemaphore(sema)
            _lastReset = DateAndTime.Now()
        End Try

    End Sub

    ''' <summary>
    ''' Eine Charge zur Tabelle hinzufügen, sollte diese noch nicht vorhanden sein
    ''' </summary>
    Private Sub mInsertCharge(ByVal oMan As Mandant, ByVal chargenItem As belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenItem, ByVal oErrors As ApplicationStateInfo, userProperties As UserDefinedFieldCollection)
        ' Import passes its per-row list; the fallback only keeps InsertCharge from receiving
        ' Nothing.
        If oErrors Is Nothing Then
            oErrors = New ApplicationStateInfo()
        End If

        Try
            If Not String.IsNullOrEmpty(chargenItem.Charge) Then
                ' Nothing happens for an empty batch name, or for one that already exists for this
                ' article and characteristic, so a batch named by several rows is inserted once.
                If Not Basic.BasicFunctions.ChargeExist(oMan, chargenItem.Artikelnummer, chargenItem.AuspraegungID, chargenItem.Charge) Then

                    ' Whenever the creation date is valid, the shift is recomputed from it,
                    ' replacing the SchichtID that the caller set.
                    If DateTimeHelper.IsValidDateTime(chargenItem.ErstelltDatum) Then
                        chargenItem.SchichtID = Schicht.GetSchichtId(oMan, chargenItem.ErstelltDatum)
                    End If

                    ' The insert result is not acted on; failures surface only through the
                    ' messages InsertCharge writes into oErrors.
                    If Not belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.InsertCharge(oMan, chargenItem, userProperties, oErrors) Then
                    End If
                End If
            End If

        Catch ex As Exception

            ' Exceptions are rethrown, so they escape Import's row loop and end the run through
            ' its outer handler.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Druckjob
    ''' </summary>
    Private Function getDruckjobID(oMan As Mandant, _
                                         Optional sMaschine As String = "", _
                                         Optional lFaID As Long = 0, _
                                         Optional sArtikel As String = "", _
                                         Optional lAuspraegungID As Int32 = 0) As Integer

        Dim recJobs As IGenericRecordset = Nothing
        ' With no machine, order or article the function returns 0, the default value of an
        ' unassigned result. The same 0 comes back when no job matches.
        If String.IsNullOrEmpty(sMaschine) And lFaID = 0 And String.IsNullOrEmpty(sArtikel) Then
        Else
            Try

                Dim sql As New System.Text.StringBuilder()

                ' First query: does any job of this client match every given filter, including the
                ' machine? This check ignores IstBeendet and IstTemporaer.
                sql.AppendFormat("Mandant={0}", oMan.Id)
                If Not String.IsNullOrEmpty(sMaschine) Then
                    sql.AppendFormat(" AND MaschinenNr={0}", SqlStrings.ToSqlString(sMaschine))
                End If
                If lFaID <> 0 Then
                    sql.AppendFormat(" AND ProdAuftragNr={0}", lFaID)
                End If
                If Not String.IsNullOrEmpty(sArtikel) Then
                    sql.AppendFormat(" AND Artikelnummer={0}", SqlStrings.ToSqlString(sArtikel))
                    ' The characteristic is filtered only together with an article, so
                    ' AuspraegungID 0 then matches only jobs stored with 0.
                    sql.AppendFormat(" AND AuspraegungID={0}", lAuspraegungID)
                End If
                Dim bMaschineExistiert As Boolean = oMan.MainDevice.Lookup.RowExists("PalettenJob", "abaPalettenEtikettenJobs", sql.ToString)

                sql = New System.Text.StringBuilder()
                sql.Append("SELECT ProdAuftragNr")
                sql.Append(", PalettenJob")
                sql.Append(", Artikelnummer")
                sql.Append(", MaschinenNr")
                sql.Append(" FROM abaPalettenEtikettenJobs WITH(ReadUncommitted) ")
                sql.AppendFormat(" WHERE Mandant={0}", oMan.Id)
                ' The machine filter is applied only if that check found a row; otherwise the
                ' search widens to jobs of any machine. For example, machine M2 with no job for
                ' order 100 falls back to an open job of M1 for order 100 and the same article.
                If Not String.IsNullOrEmpty(sMaschine) And bMaschineExistiert Then
                    sql.AppendFormat(" AND MaschinenNr={0}", SqlStrings.ToSqlString(sMaschine))
                End If
                If lFaID <> 0 Then
                    sql.AppendFormat(" AND ProdAuftragNr={0}", lFaID)
                End If
                If Not String.IsNullOrEmpty(sArtikel) Then
                    sql.AppendFormat(" AND Artikelnummer={0}", SqlStrings.ToSqlString(sArtikel))
                    sql.AppendFormat(" AND AuspraegungID={0}", lAuspraegungID)
                End If
                ' Only open, non-temporary jobs qualify, and when several match the highest job ID
                ' wins.
                sql.Append(" AND IstBeendet=0")
                sql.Append(" AND IstTemporaer=0")
                sql.Append(" ORDER BY PalettenJob DESC")

                recJobs = oMan.MainDevice.GenericConnection.OpenRecordset(sql.ToString)
                If Not recJobs.EOF Then
                    lFaID = ConversionHelper.ToInt32(recJobs("ProdAuftragNr"))
                    sArtikel = ConversionHelper.ToString(recJobs("Artikelnummer"))

                    If Not String.IsNullOrEmpty(ConversionHelper.ToString(recJobs("MaschinenNr"))) Then
                        sMaschine = ConversionHelper.ToString(recJobs("MaschinenNr"))
                    End If
                    getDruckjobID = ConversionHelper.ToInt32(recJobs("PalettenJob"))
                    Exit Function
                End If
            Catch
                Throw
            Finally
                Tools.DisposeRecordset(recJobs)
            End Try
        End If
    End Function

    Private Function mbArbeitsplatzFertigscannen(oMan As Mandant, sArbeitsplatz As String) As Boolean

        ' Decides whether a pallet from this workplace counts as scanned at once. The client-wide
        ' setting decides, unless its value says to take the setting from the workplace, in which
        ' case the workplace row's USER_PalettenScannen is used.
        Try

            Dim ScannenBuchen1 As Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN 'Wird aus ArbeitsplatzMaschinen übersteuert!
            Dim ScannenBuchen2 As Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN
            Dim ScannenBuchenResultat As Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN
            Dim Produktionsvariante As String = Basic.BasicFunctions.GetVarianteProduktion(oMan)

            ScannenBuchenResultat = Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN.PAL_ETIKETT_NICHT_SCANNEN
            ScannenBuchen1 = oMan.PropertyManager.PropertiesAllUsers.GetInt32(250203929, 0)
            ScannenBuchenResultat = ScannenBuchen1
            If ScannenBuchen1 = Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN.PAL_ETIKETT_SOFORT_SCANNEN_AUS_ARBEITSPLATZ Then

                Dim sWhere As String = "(Mandant = " & oMan.Id & ")"
                sWhere += " AND (Arbeitsplatznummer = " & SqlStrings.ToSqlString(sArbeitsplatz) & ")"

                ' VAR_PROD_BRARARIX reads the workplace from ELBELORPpsArbeitsplaetze. All other
                ' variants read it from abaPalettenArbeitsplaetze.
                Select Case Produktionsvariante

                    Case Basic.abaEnum.VAR_PROD_BRARARIX
                        ScannenBuchen2 = oMan.MainDevice.Lookup.GetInt32("USER_PalettenScannen", "ELBELORPpsArbeitsplaetze", sWhere)
                    Case Else
                        ScannenBuchen2 = oMan.MainDevice.Lookup.GetInt32("USER_PalettenScannen", "abaPalettenArbeitsplaetze", sWhere)
                End Select

                ScannenBuchenResultat = ScannenBuchen2
            End If

            ' Only SOFORT_SCANNEN and SOFORT_SCANNEN_UND_BUCHEN return True. NICHT_SCANNEN, an
            ' unresolved from-workplace value and any other value return False.
            If ScannenBuchenResultat = Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN.PAL_ETIKETT_NICHT_SCANNEN Then
                Return False
            ElseIf (ScannenBuchenResultat = Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN.PAL_ETIKETT_SOFORT_SCANNEN _
                    Or ScannenBuchenResultat = Enums.PAL_ETIKETT_SOFORT_SCANNEN_BUCHEN.PAL_ETIKETT_SOFORT_SCANNEN_UND_BUCHEN) Then
                Return True
            Else
                Return False
            End If
        Catch
            ' Exceptions, for example from the lookups, propagate to Import's outer handler and
            ' end the run.
            Throw
        End Try

    End Function

    Private Sub importHauptPaletten()

    End Sub

End Class
