' Reads and writes pallet label jobs (EtikettenJob) in the tables abaPalettenEtikettenJobs and
' abaPalettenEtikettenJobsLadungstraeger, including the job's main carrier, its layer separators
' and its user-defined fields. Save fills in default period and document year, deletes every
' carrier row of the job, upserts the job row in one IF NOT EXISTS/INSERT/ELSE/UPDATE batch, and
' then upserts the main carrier and each separator. Load opens a reader for one job, and
' data2Object maps its columns onto the object. It then reloads the carriers, weights, user field
' values and label config. Insert column lists, update lists and parameters are built from
' parallel lists that share column names, so a column added in one place must be added in all of
' them.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Partial Public Class EtikettenJobDataProvider

#Region "Public Methods"

  ''' <summary>
  ''' Fills the passed job from its stored row. Any exception is written to job.Errors instead of
  ''' being thrown, so callers must check Errors to tell a failed load from a successful one.
  ''' </summary>
  Public Shared Sub Load(man As Mandant, jobId As Integer, job As EtikettenJob)
    Try
      ' A jobId of zero or less means there is no stored job: no query runs and the job object
      ' stays as it was passed in.
      If jobId > 0 Then
        Using reader As IGenericReader = GetEtikettenJobReader(man, jobId)
          ' The select filters on Mandant and PalettenJob, so at most the first matching row is
          ' mapped onto the job.
          If reader.Read Then
            data2Object(man, job, reader)
          Else
            ' When no row matches, nothing is logged and the job keeps its incoming values.
            Exit Sub 'Job nicht gefunden? 
          End If
        End Using
      End If
    Catch ex As Exception
      ' Errors are logged into the job's own error list. Load returns normally, and the job may be
      ' only partly filled.
      Integration.Tools.LogError(ex, job.Errors)
    End Try
  End Sub

  ''' <summary>
  ''' The steps run in this order: decide whether the job is new, set defaults, delete the carrier
  ''' rows, upsert the job row, then write the carriers again. Exceptions are rethrown to the
  ''' caller, unlike in Load.
  ''' </summary>
  Public Shared Sub Save(man As Mandant, job As EtikettenJob)
    Try
      ' A JobId of zero or less marks a job that has never been stored. For example, JobId 0 gives
      ' isNew True, so SetTan runs and the defaults below are applied.
      Dim isNew As Boolean = (job.JobId <= 0)
      If Not isNew Then
        Dim sqlExists As New System.Text.StringBuilder
        ' The filter text is formatted straight from man.Id and job.JobId. Both are numbers, so
        ' the text holds no quotes.
        sqlExists.AppendFormat("Mandant = {0} AND PalettenJob = {1}", man.Id, job.JobId)
        If man.MainDevice.GenericConnection.Lookup.RowExists("PalettenJob", "abaPalettenEtikettenJobs", sqlExists.ToString) Then
          isNew = False
        End If
      End If

      If isNew Then
        ' SetTan runs before any command below is built. Anything it sets on the job, such as
        ' JobId, is therefore already in their parameters.
        job.SetTan()
      End If

      ' New jobs and temporary jobs get their defaults on every save, but only for values that are
      ' still zero. Values already set are kept.
      If isNew Or job.IstTemporaer Then
        If job.Periode = 0 Then
          ' The period comes from the application date (AppDate), not from the system clock,
          ' through the Mandant's period manager.
          job.Periode = man.PeriodenManager.Perioden.Date2Periode(Integration.BasicFunctions.AppDate).Value
        End If
        If job.Belegjahr = 0 Then
          job.Belegjahr = Integration.BasicFunctions.ManJahr
        End If
      End If

      ' All carrier rows of the job are deleted first. A carrier or separator removed from the job
      ' since the last save therefore does not survive. The loops below then write the current
      ' ones again.
      EtikettenJobLadungstraegerDeleteCommand(man, job).ExecuteNonQuery()
      ' Writes the job row as an insert or an update in one batch (see EtikettenJobSaveCommand).
      ' The same parameters serve both branches.
      EtikettenJobSaveCommand(man, job).ExecuteNonQuery()
      ' The main carrier is written only when it exists and has a Kennzeichen. An empty
      ' Kennzeichen means the job has no carrier row.
      If Not job.Ladungstraeger Is Nothing Then
        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(job.Ladungstraeger.Kennzeichen) Then
          EtikettenJobLadungstraegerSaveCommand(man, job, job.Ladungstraeger).ExecuteNonQuery()
        End If
      End If

      ' Each separator with a Kennzeichen gets its own row, keyed by Kennzeichen and Typ.
      ' Separators without a Kennzeichen are not stored.
      For Each tr As Ladungstraeger In job.Lagentrenner
        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(tr.Kennzeichen) Then
          EtikettenJobLadungstraegerSaveCommand(man, job, tr).ExecuteNonQuery()
        End If
      Next

    Catch ex As Exception
      ' Throw with no argument keeps the original stack trace for the caller.
      Throw
    End Try
  End Sub

  Private Shared Function EtikettenJobSaveCommand(man As Mandant, job As EtikettenJob) As IGenericCommand
    Dim sql As New System.Text.StringBuilder

    Dim condition As String = "Mandant = @Mandant AND PalettenJob = @PalettenJob"
    sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", "abaPalettenEtikettenJobs", condition)
    sql.Append(" BEGIN ")
    sql.AppendFormat(" INSERT INTO {0} ( ", "abaPalettenEtikettenJobs")
    ' The field list and the value list come from the same template, with "" or "@" put in front
    ' of each name. Columns and parameters therefore line up one to one, user fields included.
    sql.Append(EtikettenJobSqlInsertCommandFields(job))
    sql.Append(") VALUES (")
    sql.Append(EtikettenJobSqlInsertCommandValues(job))
    sql.Append(")")
    sql.Append(" END ")
    sql.Append(" ELSE ")
    sql.Append(" BEGIN ")
    sql.AppendFormat(" UPDATE {0} SET ", "abaPalettenEtikettenJobs")
    ' The update list leaves out Mandant and PalettenJob. Those two appear only in the WHERE
    ' condition, so the key of an existing row is never changed.
    sql.Append(EtikettenJobSqlUpdateCommandText(job))
    sql.AppendFormat(" WHERE {0}", condition)
    sql.Append(" END ")

    Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
    ' The parameters are added after the text is complete. Every @name used in either branch must
    ' be added by the fill method.
    EtikettenJobFillCommand(man, job, command)
    Return command
  End Function

  ''' <summary>
  ''' Works like EtikettenJobSaveCommand, but for one carrier row keyed by Mandant, job, Kennzeichen
  ''' and Typ. An existing row with that key only gets its Berechnungsart and AnzahlFaktor updated.
  ''' </summary>
  Private Shared Function EtikettenJobLadungstraegerSaveCommand(man As Mandant, job As EtikettenJob, lt As Ladungstraeger) As IGenericCommand
    Dim sql As New System.Text.StringBuilder

    Dim condition As String = "Mandant = @Mandant AND PalettenJob = @PalettenJob AND Ladungstraeger = @Ladungstraeger AND Typ = @Typ"
    sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", "abaPalettenEtikettenJobsLadungstraeger", condition)
    sql.Append(" BEGIN ")
    sql.AppendFormat(" INSERT INTO {0} ( ", "abaPalettenEtikettenJobsLadungstraeger")
    sql.Append(EtikettenJobLadungstraegerSqlInsertCommandFields)
    sql.Append(") VALUES (")
    sql.Append(EtikettenJobLadungstraegerSqlInsertCommandValues)
    sql.Append(")")
    sql.Append(" END ")
    sql.Append(" ELSE ")
    sql.Append(" BEGIN ")
    sql.AppendFormat(" UPDATE {0} SET ", "abaPalettenEtikettenJobsLadungstraeger")
    sql.Append(EtikettenJobLadungstraegerSqlUpdateCommandText)
    sql.AppendFormat(" WHERE {0}", condition)
    sql.Append(" END ")

    Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
    EtikettenJobLadungstraegerFillCommand(man, job, lt, command)
    Return command
  End Function

  Private Shared Function EtikettenJobSqlInsertCommandTemplate(job As EtikettenJob) As String
    Dim sql As New System.Text.StringBuilder

    sql.Append(" {0}Mandant")
    sql.Append(", {0}PalettenJob")
    sql.Append(", {0}ProdAuftragNr")
    sql.Append(", {0}Artikelnummer")
    sql.Append(", {0}Bezeichnung1")
    sql.Append(", {0}Bezeichnung2")
    sql.Append(", {0}StatusBearbeiter")
    sql.Append(", {0}StatusDatum")
    sql.Append(", {0}Periode")
    sql.Append(", {0}Nettogewicht")
    sql.Append(", {0}Bruttogewicht")
    sql.Append(", {0}MaschinenNr")
    sql.Append(", {0}Ziellager")
    sql.Append(", {0}MehrprodZulaessig")
    sql.Append(", {0}Restpaletten")
    sql.Append(", {0}IstFreigegeben")
    sql.Append(", {0}Freigabedatum")
    sql.Append(", {0}FreigegebenVon")
    sql.Append(", {0}IstBeendet")
    sql.Append(", {0}EANHandelseinheitIndustrie")
    sql.Append(", {0}EANHandelseinheit")
    sql.Append(", {0}EANVerbrauchereinheit")
    sql.Append(", {0}MEHandelseinheit")
    sql.Append(", {0}MEVerbrauchereinheit")
    sql.Append(", {0}MengeHandelseinheiten")
    sql.Append(", {0}MengeVerbrauchereinheiten")
    sql.Append(", {0}AnzahlIEKartonProLage")
    sql.Append(", {0}AnzahlLagen")
    sql.Append(", {0}ReferenzArtikelnummer")
    sql.Append(", {0}AuspraegungID")
    sql.Append(", {0}Belegjahr")
    sql.Append(", {0}Betriebsnummer")
    sql.Append(", {0}ZielLagerplatzID")
    sql.Append(", {0}IstTemporaer")
    sql.Append(", {0}Sollmenge")
    sql.Append(", {0}SollmengeBasis")
    sql.Append(", {0}SollmengeEinheit")
    sql.Append(", {0}SollmengeArt")
    sql.Append(", {0}Menge")
    sql.Append(", {0}MengeBasis")
    sql.Append(", {0}Mengeneinheit")
    sql.Append(", {0}MengeArt")
    sql.Append(", {0}MengeBasisEinheit")
    sql.Append(", {0}MengeBasisNKS")
    sql.Append(", {0}MengeLagerUmrechnung")
    sql.Append(", {0}MengeLagerEinheit")
    sql.Append(", {0}MengeLagerNKS")
    sql.Append(", {0}MengeVKUmrechnung")
    sql.Append(", {0}MengeVKEinheit")
    sql.Append(", {0}MengeVKNKS")
    sql.Append(", {0}MengeVPUmrechnung")
    sql.Append(", {0}MengeVPEinheit")
    sql.Append(", {0}MengeVPNKS")
    sql.Append(", {0}MengeartHandelseinheit")
    sql.Append(", {0}MengeHandelseinheitUmrechnung")
    sql.Append(", {0}MengeartVerbrauchereinheit")
    sql.Append(", {0}MengeVerbrauchereinheitUmrechnung")
    sql.Append(", {0}VorIdEk")
    sql.Append(", {0}VorIdVk")
    sql.Append(", {0}Kunde")
    sql.Append(", {0}KundeMatchcode")
    sql.Append(", {0}KundeName1")
    sql.Append(", {0}KundeName2")
    sql.Append(", {0}KundeAdressNr")
    sql.Append(", {0}KundeAnrede")
    sql.Append(", {0}KundeZusatz")
    sql.Append(", {0}KundeStrasse")
    sql.Append(", {0}KundeLand")
    sql.Append(", {0}KundePLZ")
    sql.Append(", {0}KundeOrt")
    sql.Append(", {0}KundeILN")
    sql.Append(", {0}Lieferant")
    sql.Append(", {0}LieferantMatchcode")
    sql.Append(", {0}LieferantName1")
    sql.Append(", {0}LieferantName2")
    sql.Append(", {0}LieferantAdressNr")
    sql.Append(", {0}LieferantAnrede")
    sql.Append(", {0}LieferantZusatz")
    sql.Append(", {0}LieferantStrasse")
    sql.Append(", {0}LieferantLand")
    sql.Append(", {0}LieferantPLZ")
    sql.Append(", {0}LieferantOrt")
    sql.Append(", {0}LieferantILN")
    sql.Append(", {0}MengeVerbrauchereinheitenJeHandelseinheit")
    sql.Append(", {0}BelIDEK")
    sql.Append(", {0}BelegnummerEK")
    sql.Append(", {0}BelIDVK")
    sql.Append(", {0}BelegnummerVK")
    sql.Append(", {0}Chargenpflicht")
    sql.Append(", {0}Nachweispflicht")
    sql.Append(", {0}PpsVkVerursacherVorID")
    sql.Append(", {0}PpsVkVerursacherBelPosID")

    'User Defined Fields
    For Each field As UserDefinedField In job.UserProperties
      sql.Append(", {0}")
      sql.Append(field.Name)
    Next

    Return sql.ToString
  End Function

  ''' <summary>
  ''' Fixed six-column list for carrier rows, filled the same way as the job template: names alone
  ''' for the field list, names with "@" for the values.
  ''' </summary>
  Private Shared Function EtikettenJobLadungstraegerSqlInsertCommandTemplate() As String
    Dim sql As New System.Text.StringBuilder

    sql.Append(" {0}Mandant")
    sql.Append(", {0}PalettenJob")
    sql.Append(", {0}Ladungstraeger")
    sql.Append(", {0}Typ")
    sql.Append(", {0}AnzahlFaktor")
    sql.Append(", {0}Berechnungsart")

    Return sql.ToString
  End Function

  ''' <summary>
  ''' SET list covering every template column except the two key columns. It must stay in step with
  ''' the template and with EtikettenJobFillCommand, or one branch refers to a parameter that was
  ''' never added.
  ''' </summary>
  Private Shared Function EtikettenJobSqlUpdateCommandText(job As EtikettenJob) As String
    Dim sql As New System.Text.StringBuilder

    sql.Append(" ProdAuftragNr = @ProdAuftragNr ")
    sql.Append(", Artikelnummer = @Artikelnummer ")
    sql.Append(", Bezeichnung1 = @Bezeichnung1")
    sql.Append(", Bezeichnung2 = @Bezeichnung2")
    sql.Append(", StatusBearbeiter = @StatusBearbeiter")
    sql.Append(", StatusDatum = @StatusDatum")
    sql.Append(", Periode = @Periode")
    sql.Append(", Nettogewicht = @Nettogewicht")
    sql.Append(", Bruttogewicht = @Bruttogewicht")
    sql.Append(", MaschinenNr = @MaschinenNr")
    sql.Append(", Ziellager = @Ziellager")
    sql.Append(", MehrprodZulaessig = @MehrprodZulaessig")
    sql.Append(", Restpaletten = @Restpaletten")
    sql.Append(", IstFreigegeben = @IstFreigegeben")
    sql.Append(", Freigabedatum = @Freigabedatum")
    sql.Append(", FreigegebenVon = @FreigegebenVon")
    sql.Append(", IstBeendet = @IstBeendet")
    sql.Append(", EANHandelseinheitIndustrie = @EANHandelseinheitIndustrie")
    sql.Append(", EANHandelseinheit = @EANHandelseinheit")
    sql.Append(", EANVerbrauchereinheit = @EANVerbrauchereinheit")
    sql.Append(", MEHandelseinheit = @MEHandelseinheit")
    sql.Append(", MEVerbrauchereinheit = @MEVerbrauchereinheit")
    sql.Append(", MengeHandelseinheiten = @MengeHandelseinheiten")
    sql.Append(", MengeVerbrauchereinheiten = @MengeVerbrauchereinheiten")
    sql.Append(", AnzahlIEKartonProLage = @AnzahlIEKartonProLage")
    sql.Append(", AnzahlLagen = @AnzahlLagen")
    sql.Append(", ReferenzArtikelnummer = @ReferenzArtikelnummer")
    sql.Append(", AuspraegungID = @AuspraegungID")
    sql.Append(", Belegjahr = @Belegjahr")
    sql.Append(", Betriebsnummer = @Betriebsnummer")
    sql.Append(", ZielLagerplatzID = @ZielLagerplatzID")
    sql.Append(", IstTemporaer = @IstTemporaer")
    sql.Append(", Sollmenge = @Sollmenge")
    sql.Append(", SollmengeBasis = @SollmengeBasis")
    sql.Append(", SollmengeEinheit = @SollmengeEinheit")
    sql.Append(", SollmengeArt = @SollmengeArt")
    sql.Append(", Menge = @Menge")
    sql.Append(", MengeBasis = @MengeBasis")
    sql.Append(", Mengeneinheit = @Mengeneinheit")
    sql.Append(", MengeArt = @MengeArt")
    sql.Append(", MengeBasisEinheit = @MengeBasisEinheit")
    sql.Append(", MengeBasisNKS = @MengeBasisNKS")
    sql.Append(", MengeLagerUmrechnung = @MengeLagerUmrechnung")
    sql.Append(", MengeLagerEinheit = @MengeLagerEinheit")
    sql.Append(", MengeLagerNKS = @MengeLagerNKS")
    sql.Append(", MengeVKUmrechnung = @MengeVKUmrechnung")
    sql.Append(", MengeVKEinheit = @MengeVKEinheit")
    sql.Append(", MengeVKNKS = @MengeVKNKS")
    sql.Append(", MengeVPUmrechnung = @MengeVPUmrechnung")
    sql.Append(", MengeVPEinheit = @MengeVPEinheit")
    sql.Append(", MengeVPNKS = @MengeVPNKS")
    sql.Append(", MengeartHandelseinheit = @MengeartHandelseinheit")
    sql.Append(", MengeHandelseinheitUmrechnung = @MengeHandelseinheitUmrechnung")
    sql.Append(", MengeartVerbrauchereinheit = @MengeartVerbrauchereinheit")
    sql.Append(", MengeVerbrauchereinheitUmrechnung = @MengeVerbrauchereinheitUmrechnung")
    sql.Append(", VorIdEk = @VorIdEk")
    sql.Append(", VorIdVk = @VorIdVk")
    sql.Append(", Kunde = @Kunde")
    sql.Append(", KundeMatchcode = @KundeMatchcode")
    sql.Append(", KundeName1 = @KundeName1")
    sql.Append(", KundeName2 = @KundeName2")
    sql.Append(", KundeAdressNr = @KundeAdressNr")
    sql.Append(", KundeAnrede = @KundeAnrede")
    sql.Append(", KundeZusatz = @KundeZusatz")
    sql.Append(", KundeStrasse = @KundeStrasse")
    sql.Append(", KundeLand = @KundeLand")
    sql.Append(", KundePLZ = @KundePLZ")
    sql.Append(", KundeOrt = @KundeOrt")
    sql.Append(", KundeILN = @KundeILN")
    sql.Append(", Lieferant = @Lieferant")
    sql.Append(", LieferantMatchcode = @LieferantMatchcode")
    sql.Append(", LieferantName1 = @LieferantName1")
    sql.Append(", LieferantName2 = @LieferantName2")
    sql.Append(", LieferantAdressNr = @LieferantAdressNr")
    sql.Append(", LieferantAnrede = @LieferantAnrede")
    sql.Append(", LieferantZusatz = @LieferantZusatz")
    sql.Append(", LieferantStrasse = @LieferantStrasse")
    sql.Append(", LieferantLand = @LieferantLand")
    sql.Append(", LieferantPLZ = @LieferantPLZ")
    sql.Append(", LieferantOrt = @LieferantOrt")
    sql.Append(", LieferantILN = @LieferantILN")
    sql.Append(", MengeVerbrauchereinheitenJeHandelseinheit = @MengeVerbrauchereinheitenJeHandelseinheit")
    sql.Append(", BelIDEK = @BelIDEK")
    sql.Append(", BelegnummerEK = @BelegnummerEK")
    sql.Append(", BelIDVK = @BelIDVK")
    sql.Append(", BelegnummerVK = @BelegnummerVK")
    sql.Append(", Chargenpflicht = @Chargenpflicht")
    sql.Append(", Nachweispflicht = @Nachweispflicht")
    sql.Append(", PpsVkVerursacherVorID = @PpsVkVerursacherVorID")
    sql.Append(", PpsVkVerursacherBelPosID = @PpsVkVerursacherBelPosID")

    'User Defined Fields
    For Each field As UserDefinedField In job.UserProperties
      ' A user field named USER_X becomes ", USER_X = @USER_X", using the same parameter name that
      ' the insert values and the fill command use.
      sql.AppendFormat(", {0} = @{0}", field.Name)
    Next

    Return sql.ToString
  End Function

  ''' <summary>
  ''' Only these two columns change on an existing carrier row. Kennzeichen and Typ are part of the
  ''' key, so changing either one produces a new row instead.
  ''' </summary>
  Private Shared Function EtikettenJobLadungstraegerSqlUpdateCommandText() As String
    Dim sql As New System.Text.StringBuilder
    sql.Append(" Berechnungsart = @Berechnungsart")
    sql.Append(", AnzahlFaktor = @AnzahlFaktor")
    Return sql.ToString
  End Function

  Private Shared Function EtikettenJobSqlInsertCommandFields(job As EtikettenJob) As String
    ' Template with an empty prefix, which gives the bare column names for the INSERT field list.
    Return String.Format(EtikettenJobSqlInsertCommandTemplate(job), "")
  End Function

  Private Shared Function EtikettenJobLadungstraegerSqlInsertCommandFields() As String
    ' The carrier template with an empty prefix, which gives the bare column names.
    Return String.Format(EtikettenJobLadungstraegerSqlInsertCommandTemplate, "")
  End Function

  Private Shared Function EtikettenJobSqlInsertCommandValues(job As EtikettenJob) As String
    ' Template with "@" as prefix, which gives the matching parameter names for VALUES.
    Return String.Format(EtikettenJobSqlInsertCommandTemplate(job), "@")
  End Function

  Private Shared Function EtikettenJobLadungstraegerSqlInsertCommandValues() As String
    ' The carrier template with "@" as prefix, which gives the parameter names for VALUES.
    Return String.Format(EtikettenJobLadungstraegerSqlInsertCommandTemplate, "@")
  End Function

  ''' <summary>
  ''' Adds one parameter for every name used in the job batch: the key columns, the fixed columns,
  ''' and one per user field. Parameter names must match the template and the update text exactly.
  ''' </summary>
  Private Shared Sub EtikettenJobFillCommand(man As Mandant, job As EtikettenJob, command As IGenericCommand)

    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("PalettenJob", GetType(Int32), job.JobId)
    command.AppendInParameter("ProdAuftragNr", GetType(Int32), job.FaId)
    command.AppendInParameter("Artikelnummer", GetType(String), job.Artikelnummer)
    command.AppendInParameter("Bezeichnung1", GetType(String), job.Bezeichnung1)
    command.AppendInParameter("Bezeichnung2", GetType(String), job.Bezeichnung2)
    ' StatusBearbeiter and StatusDatum are taken from the current user and the current clock, not
    ' from the job. Every save stamps them, whatever data2Object loaded.
    command.AppendInParameter("StatusBearbeiter", GetType(String), man.Benutzer.Name)
    command.AppendInParameter("StatusDatum", GetType(Date), Now)
    command.AppendInParameter("Periode", GetType(Int32), job.Periode)
    command.AppendInParameter("Nettogewicht", GetType(Decimal), job.Nettogewicht)
    ' The Bruttogewicht column is written from BruttogewichtMitLt. data2Object compares the stored
    ' column against that same property.
    command.AppendInParameter("Bruttogewicht", GetType(Decimal), job.BruttogewichtMitLt)
    command.AppendInParameter("MaschinenNr", GetType(String), job.Arbeitsplatz)
    command.AppendInParameter("Ziellager", GetType(String), job.Ziellager)
    ' Boolean flags are stored as Int16 through CShort. In VB, CShort(True) is -1 and
    ' CShort(False) is 0. GetDBBoolean reads them back in data2Object.
    command.AppendInParameter("MehrprodZulaessig", GetType(Int16), CShort(job.MehrprodZulaessig))
    command.AppendInParameter("Restpaletten", GetType(String), job.Restpaletten)
    command.AppendInParameter("IstFreigegeben", GetType(Int16), CShort(job.IstFreigegeben))
    ' A Freigabedatum that DateTimeHelper.IsValidDate rejects is stored as NULL instead of that
    ' date value.
    If DateTimeHelper.IsValidDate(job.Freigabedatum) Then
      command.AppendInParameter("Freigabedatum", GetType(Date), job.Freigabedatum)
    Else
      command.AppendInParameter("Freigabedatum", GetType(Date), DBNull.Value)
    End If
    command.AppendInParameter("FreigegebenVon", GetType(String), job.FreigegebenVon)
    command.AppendInParameter("IstBeendet", GetType(Int16), CShort(job.IstBeendet))
    command.AppendInParameter("EANHandelseinheitIndustrie", GetType(String), job.EANHandelseinheitIndustrie)
    command.AppendInParameter("EANHandelseinheit", GetType(String), job.EANHandelseinheit)
    command.AppendInParameter("EANVerbrauchereinheit", GetType(String), job.EANVerbrauchereinheit)
    command.AppendInParameter("MEHandelseinheit", GetType(String), job.MEHandelseinheit)
    command.AppendInParameter("MEVerbrauchereinheit", GetType(String), job.MEVerbrauchereinheit)
    command.AppendInParameter("MengeHandelseinheiten", GetType(Decimal), job.MengeHandelseinheiten)
    command.AppendInParameter("MengeVerbrauchereinheiten", GetType(Decimal), job.MengeVerbrauchereinheiten)
    command.AppendInParameter("AnzahlIEKartonProLage", GetType(Int32), job.AnzahlIEKartonProLage)
    command.AppendInParameter("AnzahlLagen", GetType(Int32), job.AnzahlLagen)
    command.AppendInParameter("ReferenzArtikelnummer", GetType(String), job.ReferenzArtikelnummer)
    command.AppendInParameter("AuspraegungID", GetType(Int32), job.AuspraegungId)
    command.AppendInParameter("Belegjahr", GetType(Int16), job.Belegjahr)
    ' The Betriebsnummer column holds the job's NveNummernkreis. data2Object maps it back the same
    ' way.
    command.AppendInParameter("Betriebsnummer", GetType(String), job.NveNummernkreis)
    command.AppendInParameter("ZielLagerplatzID", GetType(Int32), job.ZielLagerplatzId)
    command.AppendInParameter("IstTemporaer", GetType(Int16), CShort(job.IstTemporaer))
    command.AppendInParameter("Sollmenge", GetType(Decimal), job.SollMenge)
    command.AppendInParameter("SollmengeBasis", GetType(Decimal), job.SollMengeBasis)
    command.AppendInParameter("SollmengeEinheit", GetType(String), job.SollmengeEinheit)
    command.AppendInParameter("SollmengeArt", GetType(Int16), job.SollmengeArt)
    command.AppendInParameter("Menge", GetType(Decimal), job.Menge)
    command.AppendInParameter("MengeBasis", GetType(Decimal), job.MengeBasis)
    command.AppendInParameter("Mengeneinheit", GetType(String), job.Mengeneinheit)
    command.AppendInParameter("MengeArt", GetType(Int16), job.Mengeart)
    command.AppendInParameter("MengeBasisEinheit", GetType(String), job.MengeBasisEinheit)
    command.AppendInParameter("MengeBasisNKS", GetType(Int16), job.MengeBasisNks)
    command.AppendInParameter("MengeLagerUmrechnung", GetType(Decimal), job.MengeLagerUmrechnung)
    command.AppendInParameter("MengeLagerEinheit", GetType(String), job.MengeLagerEinheit)
    command.AppendInParameter("MengeLagerNKS", GetType(Int16), job.MengeLagerNks)
    command.AppendInParameter("MengeVKUmrechnung", GetType(Decimal), job.MengeVkUmrechnung)
    command.AppendInParameter("MengeVKEinheit", GetType(String), job.MengeVkEinheit)
    command.AppendInParameter("MengeVKNKS", GetType(Int16), job.MengeVkNks)
    command.AppendInParameter("MengeVPUmrechnung", GetType(Decimal), job.MengeVpUmrechnung)
    command.AppendInParameter("MengeVPEinheit", GetType(String), job.MengeVpEinheit)
    command.AppendInParameter("MengeVPNKS", GetType(Int16), job.MengeVpNks)
    ' -1 on the job stands for a missing value and is stored as NULL. data2Object turns NULL back
    ' into -1, so the value survives a round trip.
    If job.MengeartHandelseinheit = -1 Then
      command.AppendInParameter("MengeartHandelseinheit", GetType(Int16), DBNull.Value)
    Else
      command.AppendInParameter("MengeartHandelseinheit", GetType(Int16), job.MengeartHandelseinheit)
    End If
    command.AppendInParameter("MengeHandelseinheitUmrechnung", GetType(Decimal), job.MengeHandelseinheitUmrechnung)
    ' The same -1 to NULL rule applies to the consumer-unit quantity type as to the trading-unit
    ' one above.
    If job.MengeartVerbrauchereinheit = -1 Then
      command.AppendInParameter("MengeartVerbrauchereinheit", GetType(Int16), DBNull.Value)
    Else
      command.AppendInParameter("MengeartVerbrauchereinheit", GetType(Int16), job.MengeartVerbrauchereinheit)
    End If
    ' This is the only conversion factor passed as Double. data2Object reads it back with
    ' GetDouble, so both sides must change together.
    command.AppendInParameter("MengeVerbrauchereinheitUmrechnung", GetType(Double), job.MengeVerbrauchereinheitUmrechnung)
    command.AppendInParameter("VorIdEk", GetType(Int32), job.VorIdEk)
    command.AppendInParameter("VorIdVk", GetType(Int32), job.VorIdVk)
    command.AppendInParameter("Kunde", GetType(String), job.Kunde)
    command.AppendInParameter("KundeMatchcode", GetType(String), job.KundeMatchcode)
    command.AppendInParameter("KundeName1", GetType(String), job.KundeName1)
    command.AppendInParameter("KundeName2", GetType(String), job.KundeName2)
    command.AppendInParameter("KundeAdressNr", GetType(Int32), job.KundeAdressNummer)
    command.AppendInParameter("KundeAnrede", GetType(String), job.KundeAnrede)
    command.AppendInParameter("KundeZusatz", GetType(String), job.KundeZusatz)
    command.AppendInParameter("KundeStrasse", GetType(String), job.KundeStrasse)
    command.AppendInParameter("KundeLand", GetType(String), job.KundeLand)
    command.AppendInParameter("KundePLZ", GetType(String), job.KundePlz)
    command.AppendInParameter("KundeOrt", GetType(String), job.KundeOrt)
    command.AppendInParameter("KundeILN", GetType(String), job.KundeIln)
    command.AppendInParameter("Lieferant", GetType(String), job.Lieferant)
    command.AppendInParameter("LieferantMatchcode", GetType(String), job.LieferantMatchcode)
    command.AppendInParameter("LieferantName1", GetType(String), job.LieferantName1)
    command.AppendInParameter("LieferantName2", GetType(String), job.LieferantName2)
    command.AppendInParameter("LieferantAdressNr", GetType(Int32), job.LieferantAdressNummer)
    command.AppendInParameter("LieferantAnrede", GetType(String), job.LieferantAnrede)
    command.AppendInParameter("LieferantZusatz", GetType(String), job.LieferantZusatz)
    command.AppendInParameter("LieferantStrasse", GetType(String), job.LieferantStrasse)
    command.AppendInParameter("LieferantLand", GetType(String), job.LieferantLand)
    command.AppendInParameter("LieferantPLZ", GetType(String), job.LieferantPlz)
    command.AppendInParameter("LieferantOrt", GetType(String), job.LieferantOrt)
    command.AppendInParameter("LieferantILN", GetType(String), job.LieferantIln)
    command.AppendInParameter("MengeVerbrauchereinheitenJeHandelseinheit", GetType(Decimal), job.MengeVerbrauchereinheitenJeHandelseinheit)
    command.AppendInParameter("BelIDEK", GetType(Int32), job.BelIdEk)
    command.AppendInParameter("BelegnummerEK", GetType(String), job.BelegnummerEk)
    command.AppendInParameter("BelIDVK", GetType(Int32), job.BelIdVk)
    command.AppendInParameter("BelegnummerVK", GetType(String), job.BelegnummerVk)
    ' These two values come from the job's backing fields directly, the same fields data2Object
    ' fills.
    command.AppendInParameter("Chargenpflicht", GetType(Int16), job._chargenpflicht)
    command.AppendInParameter("Nachweispflicht", GetType(Int16), job._nachweispflicht)
    command.AppendInParameter("PpsVkVerursacherVorID", GetType(Int32), job.PpsVkVerursacherVorId)
    command.AppendInParameter("PpsVkVerursacherBelPosID", GetType(Int32), job.PpsVkVerursacherBelPosId)

    'User Defined Fields
    For Each field As UserDefinedField In job.UserProperties
      ' Each user field gets exactly one parameter, typed by its field type. Null and DBNull
      ' values become typed NULL parameters. The template and the update text list every user
      ' field whatever its type, so a new field type needs a Case here as well.
      Select Case field.Typ
        Case UserDefinedFieldType.Boolean, UserDefinedFieldType.Option
          If field.Value Is DBNull.Value Or field.Value Is Nothing Then
            command.AppendInParameter(field.Name, GetType(Int16), DBNull.Value)
          Else
            command.AppendInParameter(field.Name, GetType(Int16), Renlarex.Core.Tools.ConversionHelper.ToInt16(field.Value))
          End If
        Case UserDefinedFieldType.Integer
          If field.Value Is DBNull.Value Or field.Value Is Nothing Then
            command.AppendInParameter(field.Name, GetType(Int16), DBNull.Value)
          Else
            command.AppendInParameter(field.Name, GetType(Int32), Renlarex.Core.Tools.ConversionHelper.ToInt32(field.Value))
          End If
        Case UserDefinedFieldType.Decimal
          If field.Value Is DBNull.Value Or field.Value Is Nothing Then
            command.AppendInParameter(field.Name, GetType(Decimal), DBNull.Value)
          Else
            command.AppendInParameter(field.Name, GetType(Decimal), Renlarex.Core.Tools.ConversionHelper.ToDecimal(field.Value))
          End If
        Case UserDefinedFieldType.Date
          ' Date fields use IsValidDate instead of a null check, so null, DBNull and any value it
          ' rejects are all stored as NULL.
          If Not DateTimeHelper.IsValidDate(field.Value) Then
            command.AppendInParameter(field.Name, GetType(Date), DBNull.Value)
          Else
            command.AppendInParameter(field.Name, GetType(Date), Renlarex.Core.Tools.ConversionHelper.ToDateTime(field.Value))
          End If
        Case UserDefinedFieldType.String
          If field.Value Is DBNull.Value Or field.Value Is Nothing Then
            command.AppendInParameter(field.Name, GetType(String), DBNull.Value)
          Else
            ' String fields are converted with ConversionHelper.ToString before they are passed.
            command.AppendInParameter(field.Name, GetType(String), Renlarex.Core.Tools.ConversionHelper.ToString(field.Value))
          End If
      End Select
    Next

    'DaaaA!! nie verwenden - NULL werden beim CopyToParameters nicht beruecksichtigt

  End Sub

  ''' <summary>
  ''' The parameters of EtikettenJobLadungstraegerSqlInsertCommandTemplate for one carrier or separator row of the job.
  ''' </summary>
  Private Shared Sub EtikettenJobLadungstraegerFillCommand(man As Mandant, job As EtikettenJob, lt As Ladungstraeger, command As IGenericCommand)
    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("PalettenJob", GetType(Int32), job.JobId)
    command.AppendInParameter("Ladungstraeger", GetType(String), lt.Kennzeichen)
    ' Typ is part of the row key. The main carrier and a separator with the same Kennzeichen are
    ' therefore kept as two separate rows.
    command.AppendInParameter("Typ", GetType(Int16), CShort(lt.Typ))
    command.AppendInParameter("AnzahlFaktor", GetType(Int32), lt.AnzahlFaktor)
    ' The Berechnungsart enum is stored as Int16. data2ObjectLadungstraeger casts it back when it
    ' rebuilds a separator.
    command.AppendInParameter("Berechnungsart", GetType(Int16), CShort(lt.Berechnungsart))
  End Sub

  Private Shared Sub SaveOld(man As Mandant, job As EtikettenJob)
    Dim rst As IGenericRecordset = Nothing
    Try

    Catch ex As Exception
      Throw
    Finally
      Tools.DisposeRecordset(rst)
    End Try
  End Sub

  ''' <summary>
  ''' Deletes every carrier row of the job, of every Typ. Save runs it before the job upsert and
  ''' before writing the carriers again.
  ''' </summary>
  Private Shared Function EtikettenJobLadungstraegerDeleteCommand(man As Mandant, job As EtikettenJob) As IGenericCommand
    Dim sql As New System.Text.StringBuilder

    Dim condition As String = "Mandant = @Mandant AND PalettenJob = @PalettenJob"
    sql.AppendFormat("DELETE FROM {0} WHERE {1}", "abaPalettenEtikettenJobsLadungstraeger", condition)

    Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("PalettenJob", GetType(Int32), job.JobId)

    Return command
  End Function

#End Region


#Region "Friend Methods"
  ''' <summary>
  ''' Maps the current reader row onto the job, then reloads its carriers, weights, user field
  ''' values and label config. The order matters: JobId must be set before the carrier reader opens,
  ''' and the article fields before ReadGewichte runs. The reader is disposed in Finally, so callers
  ''' cannot use it after this call. Errors are logged in job.Errors, and mapping stops at the
  ''' failing step.
  ''' </summary>
  Friend Shared Sub data2Object(man As Mandant, job As EtikettenJob, reader As IGenericReader)
    Try
      With job
        ' JobId is set first because GetEtikettenJobLadungstraegerReader below selects the
        ' carriers by job.JobId.
        .JobId = reader.GetInt32("PalettenJob")
        .FaId = reader.GetInt32("ProdAuftragNr")
        .PpsVkVerursacherBelPosId = reader.GetInt32("PpsVkVerursacherBelPosID")
        .PpsVkVerursacherVorId = reader.GetInt32("PpsVkVerursacherVorID")
        .Belegjahr = reader.GetInt16("Belegjahr")
        .Periode = reader.GetInt32("Periode")

        'Artikel
        ._artikelnummer = reader.GetString("Artikelnummer")
        ._auspraegungId = reader.GetInt32("AuspraegungID")
        .Bezeichnung1 = reader.GetString("Bezeichnung1")
        .Bezeichnung2 = reader.GetString("Bezeichnung2")
        ._chargenpflicht = reader.GetInt16("Chargenpflicht")
        ._nachweispflicht = reader.GetInt16("Nachweispflicht")
        .ReferenzArtikelnummer = reader.GetString("ReferenzArtikelnummer")
        .EANHandelseinheitIndustrie = reader.GetString("EANHandelseinheitIndustrie")
        .EANHandelseinheit = reader.GetString("EANHandelseinheit")
        .EANVerbrauchereinheit = reader.GetString("EANVerbrauchereinheit")
        .AnzahlIEKartonProLage = reader.GetInt32("AnzahlIEKartonProLage")
        .AnzahlLagen = reader.GetInt32("AnzahlLagen")

        'Mengeneinheiten
        ._mengeBasisEinheit = reader.GetString("MengeBasisEinheit")
        ._mengeBasisNks = reader.GetInt16("MengeBasisNKS")
        ._mengeLagerUmrechnung = reader.GetDecimal("MengeLagerUmrechnung")
        ._mengeLagerEinheit = reader.GetString("MengeLagerEinheit")
        ._mengeLagerNks = reader.GetInt16("MengeLagerNKS")
        ._mengeVkUmrechnung = reader.GetDecimal("MengeVKUmrechnung")
        ._mengeVkEinheit = reader.GetString("MengeVKEinheit")
        ._mengeVkNks = reader.GetInt16("MengeVKNKS")
        ._mengeVpUmrechnung = reader.GetDecimal("MengeVPUmrechnung")
        ._mengeVpEinheit = reader.GetString("MengeVPEinheit")
        ._mengeVpNks = reader.GetInt16("MengeVPNKS")
        ._mengeHandelseinheitUmrechnung = reader.GetDecimal("MengeHandelseinheitUmrechnung")
        ._mengeVerbrauchereinheitUmrechnung = reader.GetDouble("MengeVerbrauchereinheitUmrechnung")
        ._mengeVerbrauchereinheitenJeHandelseinheit = reader.GetDecimal("MengeVerbrauchereinheitenJeHandelseinheit")

        'Sollmenge
        ._sollmenge = reader.GetDecimal("Sollmenge")
        ._sollmengeBasis = reader.GetDecimal("SollmengeBasis")
        ._sollmengeEinheit = reader.GetString("SollmengeEinheit")
        ._sollmengeArt = reader.GetInt16("SollmengeArt")

        'AnzahlHE
        ._menge = reader.GetDecimal("Menge")
        ._mengeBasis = reader.GetDecimal("MengeBasis")
        ' A NULL quantity type becomes the sentinel -1, mirroring the fill command, which writes
        ' -1 back as NULL.
        If reader.IsDBNull("MengeartHandelseinheit") Then _
          ._mengeartHandelseinheit = -1 Else _
          ._mengeartHandelseinheit = reader.GetInt16("MengeartHandelseinheit")
        If reader.IsDBNull("MengeartVerbrauchereinheit") Then _
          ._mengeartVerbrauchereinheit = -1 Else _
          ._mengeartVerbrauchereinheit = reader.GetInt16("MengeartVerbrauchereinheit")
        .Mengeneinheit = reader.GetString("Mengeneinheit")
        .Mengeart = reader.GetInt16("Mengeart")
        'Palettenmengen
        .MengeHandelseinheiten = reader.GetDecimal("MengeHandelseinheiten")
        .MEHandelseinheit = reader.GetString("MEHandelseinheit")
        .MengeVerbrauchereinheiten = reader.GetDecimal("MengeVerbrauchereinheiten")
        .MEVerbrauchereinheit = reader.GetString("MEVerbrauchereinheit")
        ' Runs after Artikelnummer and AuspraegungId are set, because ReadGewichte may fetch a
        ' config by those values when job.Config is Nothing.
        ReadGewichte(job)

        .Ziellager = reader.GetString("Ziellager")
        .ZielLagerplatzId = reader.GetInt32("ZielLagerplatzID")
        .Arbeitsplatz = reader.GetString("MaschinenNr")
        .NveNummernkreis = reader.GetString("Betriebsnummer")
        ' Flags stored as Int16 (0 or -1 from CShort) are read back as booleans.
        .MehrprodZulaessig = reader.GetDBBoolean("MehrprodZulaessig")
        .Restpaletten = reader.GetString("Restpaletten")

        .KundeAdressNummer = reader.GetInt32("KundeAdressNr")

        'DATEN IN JOB
        .Kunde = reader.GetString("Kunde")
        .KundeAnrede = reader.GetString("KundeAnrede")
        .KundeName1 = reader.GetString("KundeName1")
        .KundeName2 = reader.GetString("KundeName2")
        .KundeZusatz = reader.GetString("KundeZusatz")
        .KundeIln = reader.GetString("KundeILN")
        .KundeMatchcode = reader.GetString("KundeMatchcode")
        .KundeStrasse = reader.GetString("KundeStrasse")
        .KundeLand = reader.GetString("KundeLand")
        .KundePlz = reader.GetString("KundePlz")
        .KundeOrt = reader.GetString("KundeOrt")

        .LieferantAdressNummer = reader.GetInt32("LieferantAdressNr")
        .Lieferant = reader.GetString("Lieferant")
        .LieferantAnrede = reader.GetString("LieferantAnrede")
        .LieferantName1 = reader.GetString("LieferantName1")
        .LieferantName2 = reader.GetString("LieferantName2")
        .LieferantZusatz = reader.GetString("LieferantZusatz")
        .LieferantIln = reader.GetString("LieferantILN")
        .LieferantMatchcode = reader.GetString("LieferantMatchcode")
        .LieferantStrasse = reader.GetString("LieferantStrasse")
        .LieferantLand = reader.GetString("LieferantLand")
        .LieferantPlz = reader.GetString("LieferantPlz")
        .LieferantOrt = reader.GetString("LieferantOrt")

        .VorIdEk = reader.GetInt32("VorIDEK")
        .BelIdEk = reader.GetInt32("BelIDEK")
        .BelegnummerEk = reader.GetString("BelegnummerEK")

        .VorIdVk = reader.GetInt32("VorIDVK")
        .BelIdVk = reader.GetInt32("BelIDVK")
        .BelegnummerVk = reader.GetString("BelegnummerVK")

        .IstFreigegeben = reader.GetDBBoolean("IstFreigegeben")
        ' Freigabedatum is taken as returned by the reader. On save, only dates that pass
        ' IsValidDate are written.
        .Freigabedatum = reader.GetDateTime("Freigabedatum")
        .FreigegebenVon = reader.GetString("FreigegebenVon")

        .IstBeendet = reader.GetDBBoolean("IstBeendet")

        .IstTemporaer = reader.GetDBBoolean("IstTemporaer")

        .StatusBearbeiter = reader.GetString("StatusBearbeiter")
        ' StatusBearbeiter and StatusDatum are loaded for display only. Save replaces them with
        ' the current user and time.
        .StatusDatum = reader.GetDateTime("StatusDatum")

        'LADUNGSTRÄGER
        Using lROrd As IGenericReader = GetEtikettenJobLadungstraegerReader(man, job.JobId)
          ' The job's existing carrier and separators are cleared only when stored carrier rows
          ' exist. A job with a preset carrier and no stored rows keeps that preset.
          If lROrd.HasRows Then
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(.Ladungstraeger.Kennzeichen) Then
              .Ladungstraeger.Clear()
            End If

            If .Lagentrenner.Count > 0 Then
              .Lagentrenner.Clear()
            End If
          End If

          ' Rows arrive sorted by Typ, then by Kennzeichen. Each row either sets the main carrier
          ' or adds to the separators.
          While lROrd.Read
            data2ObjectLadungstraeger(man, job, lROrd)
          End While
        End Using

        'KORRIEGIEREN DIE LADUNGSTRÄGER
        Dim bruttogewicht As Decimal = reader.GetDecimal("Bruttogewicht")
        If bruttogewicht <> .BruttogewichtMitLt Then
          Dim gewichtMitArtikel As Decimal = bruttogewicht - .BruttogewichtOhneLt
          If gewichtMitArtikel < 0 Then
            gewichtMitArtikel = 0
          End If
        End If

        ' Reads the user property USER_PalettenLadungstraegerLange through the job's indexer. Its
        ' Decimal value replaces the main carrier's Laenge only when it is not empty and differs
        ' from it.
        Dim len As Decimal = ConversionHelper.ToDecimal(job("USER_PalettenLadungstraegerLange"))

        If Not Info.IsNullOrEmpty(len) AndAlso Not .Ladungstraeger Is Nothing Then
          If Not Info.IsNullOrEmpty(len) AndAlso _
              job.Ladungstraeger.Laenge <> len Then
            job.Ladungstraeger.Laenge = len
          End If
        End If

        'FELDER HOLEN
        For Each field As UserDefinedField In .UserProperties
          ''Falls Feld in der View vorhanden ist
          If reader.Contains(field.Name) Then
            ' A user field takes the stored value only when the row has a column of that name.
            ' Other fields keep the value they had.
            field.Value = reader.GetValue(field.Name)
          End If
        Next

      End With ' job
      ' The label config is looked up by article and variant, plus a partner key: Kunde first,
      ' then Lieferant, then empty. For example, an empty Kunde and a Lieferant of "L1" look up
      ' with "L1".
      If Not String.IsNullOrEmpty(job.Kunde) Then
        job._config = EtikettenConfigDataProvider.GetConfig(man, job.Artikelnummer, job.AuspraegungId, job.Kunde, True, True)
      ElseIf Not String.IsNullOrEmpty(job.Lieferant) Then
        job._config = EtikettenConfigDataProvider.GetConfig(man, job.Artikelnummer, job.AuspraegungId, job.Lieferant, True, True)
      Else
        job._config = EtikettenConfigDataProvider.GetConfig(man, job.Artikelnummer, job.AuspraegungId, "", True, True)
      End If

    Catch ex As Exception
      ' Any failure above, including exception 5003 from a carrier row, ends the mapping here. The
      ' error goes into job.Errors, and _config may stay unset.
      Integration.Tools.LogError(ex, job.Errors)
    Finally
      ' The reader passed in is always disposed, whether or not mapping succeeded.
      Tools.DisposeReader(reader)
    End Try
  End Sub

  ''' <summary>
  ''' Applies one carrier row to the job, chosen by its Typ. If the job has no separator list, or
  ''' the row has an empty Kennzeichen, the row is skipped, even when it is the main carrier. Typ
  ''' values other than the two handled below are ignored.
  ''' </summary>
  Private Shared Sub data2ObjectLadungstraeger(man As Mandant, job As EtikettenJob, reader As IGenericReader)
    If job.Lagentrenner Is Nothing Then
      Exit Sub
    End If

    Dim jobLadungstraeger As String = reader.GetString("Ladungstraeger")
    Dim jobType As Integer = reader.GetInt16("Typ")

    If String.IsNullOrEmpty(jobLadungstraeger) Then
      Exit Sub
    End If

    Select Case CType(jobType, Integration.Paletten.PalettenEnum.Ladungstraegertyp)
      Case Integration.Paletten.PalettenEnum.Ladungstraegertyp.Ladungstraeger
        ' SetLadungstraeger returning False throws OfficeLineException 5003. data2Object catches
        ' it and logs it, and the remaining carrier rows are then not read.
        If job.SetLadungstraeger(jobLadungstraeger) Then
          job.Ladungstraeger.AnzahlFaktor = reader.GetInt32("AnzahlFaktor")
        Else
          Throw New OfficeLineException(5003, "Initialisierung des Ladungsträgers fehlgeschlagen")
        End If
      Case Integration.Paletten.PalettenEnum.Ladungstraegertyp.Zwischentraeger
        Try
          ' A separator Kennzeichen that is already on the job adds to that separator's
          ' AnzahlFaktor instead of adding a second entry. For example, factors 2 and 3 give 5.
          If job.Lagentrenner.ContainsLagentrenner(jobLadungstraeger) Then
            With job.Lagentrenner(jobLadungstraeger)
              .AnzahlFaktor = .AnzahlFaktor + reader.GetInt32("AnzahlFaktor")
            End With
          Else
            ' A new separator gets 0 as its third argument, the row's AnzahlFaktor and the
            ' Berechnungsart cast back from Int16.
            job.Lagentrenner.AddLagentrenner(man, jobLadungstraeger, 0, reader.GetInt32("AnzahlFaktor"), CType(reader.GetInt16("Berechnungsart"), Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart))
          End If
        Catch ex As Exception
          Throw
        End Try
    End Select
  End Sub

  ''' <summary>
  ''' Resets the job's eight stored weights to 0, then copies them from the label config. When
  ''' job.Config is Nothing, a config is fetched with an empty partner key and is not kept on the
  ''' job. It returns True on success and otherwise rethrows, so it never returns False. If anything
  ''' throws after the reset, the weights stay 0.
  ''' </summary>
  Public Shared Function ReadGewichte(job As EtikettenJob) As Boolean
    Try
      With job
        ._gewichtBasisNetto = 0
        ._gewichtBasisBrutto = 0
        ._gewichtLmeNetto = 0
        ._gewichtLmeBrutto = 0
        ._gewichtVkNetto = 0
        ._gewichtVkBrutto = 0
        ._gewichtVpNetto = 0
        ._gewichtVpBrutto = 0

        Dim config As Basic.EtikettenConfig = job.Config
        If config Is Nothing Then
          config = EtikettenConfigDataProvider.GetConfig(job.Mandant, job.Artikelnummer, job.AuspraegungId, "", True, True)
        End If

        ._gewichtBasisNetto = config.GewichtBasisNetto
        ._gewichtBasisBrutto = config.GewichtBasisBrutto
        ._gewichtLmeNetto = config.GewichtLMENetto
        ._gewichtLmeBrutto = config.GewichtLMEBrutto
        ._gewichtVkNetto = config.GewichtVKNetto
        ._gewichtVkBrutto = config.GewichtVKBrutto
        ._gewichtVpNetto = config.GewichtVPNetto
        ._gewichtVpBrutto = config.GewichtVPBrutto
      End With
      Return True
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Returns an open reader for one job row. The caller owns it and must dispose it. Load does this
  ''' with Using.
  ''' </summary>
  Friend Shared Function GetEtikettenJobReader(man As Mandant, jobId As Integer) As IGenericReader
    Return EtikettenJobSelectCommand(man, jobId).ExecuteReader
  End Function

  ''' <summary>
  ''' Returns an open reader over all carrier rows of the job. data2Object disposes it with Using.
  ''' </summary>
  Friend Shared Function GetEtikettenJobLadungstraegerReader(man As Mandant, jobId As Integer) As IGenericReader
    Return EtikettenJobLadungstraegerSelectCommand(man, jobId).ExecuteReader
  End Function

  Private Shared Function EtikettenJobSelectCommand(man As Mandant, jobId As Integer) As IGenericCommand
    Dim sql As New System.Text.StringBuilder

    ' READUNCOMMITTED does not wait for locks held by other sessions. The row read may therefore
    ' include changes that are not yet committed.
    sql.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", "abaPalettenEtikettenJobs")
    sql.Append(" WHERE Mandant = @Mandant AND PalettenJob = @PalettenJob")

    Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("PalettenJob", GetType(Int32), jobId)

    Return command
  End Function

  Private Shared Function EtikettenJobLadungstraegerSelectCommand(man As Mandant, jobId As Integer) As IGenericCommand
    Dim sql As New System.Text.StringBuilder

    sql.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", "abaPalettenEtikettenJobsLadungstraeger")
    sql.Append(" WHERE Mandant = @Mandant AND PalettenJob = @PalettenJob")
    ' Sorted by Typ, then by Kennzeichen, so rows of the same carrier type come in a fixed order.
    sql.Append(" ORDER BY Typ, Ladungstraeger")

    Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("PalettenJob", GetType(Int32), jobId)

    Return command
  End Function
#End Region

#Region "Public Shared Methods"

  ''' <summary>
  ''' Builds, but does not run, an UPDATE that withdraws a job's release: IstFreigegeben becomes 0
  ''' and FreigabeDatum becomes NULL. It also stamps the current user and time. The caller must
  ''' execute it, and the EtikettenJob object in memory is not changed.
  ''' </summary>
  Public Shared Function EtikettenJobSperrenUpdateCommand(man As Mandant, jobId As Integer) As IGenericCommand
    Dim sql As New System.Text.StringBuilder

    sql.Append("UPDATE abaPalettenEtikettenJobs")
    sql.Append(" SET IstFreigegeben = 0")
    sql.Append(", FreigabeDatum = NULL")
    sql.Append(", StatusBearbeiter= @StatusBearbeiter")
    sql.Append(", StatusDatum= @StatusDatum")
    sql.Append(" WHERE Mandant = @Mandant AND PalettenJob = @PalettenJob")

    Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("PalettenJob", GetType(Int32), jobId)
    command.AppendInParameter("StatusBearbeiter", GetType(String), man.Benutzer.Name)
    command.AppendInParameter("StatusDatum", GetType(Date), Date.Now)

    Return command
  End Function

#End Region

End Class
