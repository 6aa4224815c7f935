' Builds and runs SQL for the table tAbaWareneinsatz, whose rows are scoped by the current
' connection ID and a job ID. ChargenWareneinsatzDataProvider runs the commands and statements
' that ChargenWareneinsatzSql builds. A run draws or reuses a job ID, usually deletes that job's
' rows, then executes one of two stored procedures with the same connection and job IDs. The
' result is read back with a grouped select under the same filter, so the reader must get the job
' ID the fill used. A separate insert command writes one row into dalnoViaWareneinsatz, stamped
' with the current user and the application date.
Imports Renlarex
Imports Renlarex.OfficeLine

Public Class ChargenWareneinsatzDataProvider

    ''' <summary>
    ''' Supplies the job ID that scopes one run's rows; the table name and the 1 are passed to
    ''' GetChargenTan as they stand.
    ''' </summary>
    Public Shared Function GetWareneinsatzJobId(ByVal man As Engine.Mandant) As Integer
      Return belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetChargenTan(man, "tAbaWareneinsatz", 1)
    End Function

    ''' <summary>
    ''' Removes the rows of the current connection for this job, using the filter from
    ''' GetWareneinsatzClause.
    ''' </summary>
    Public Shared Sub ClearWareneinsatz(ByVal man As Engine.Mandant, ByVal jobId As Integer)
      ChargenWareneinsatzSql.ClearWareneinsatzCommand(man, jobId).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' jobId is ByRef, so a drawn ID goes back to the caller for use with
    ''' ChargenWareneinsatzResultReader. noClear keeps the job's earlier rows. clearOnly stops after
    ''' the delete step, so with both flags true only a job ID is obtained. Any exception from the
    ''' steps is rethrown unchanged.
    ''' </summary>
    Public Shared Function FillTableWareneinsatzOutNew2(ByVal man As Engine.Mandant, artikel As String, auspraegungId As Integer, charge As String, mitPpsRueck As Boolean, mitPaletten As Boolean, ByVal maxAnzahlPpsRueckmeldungen As Integer, noDetails As Boolean, ByRef jobId As Integer, ByVal clearOnly As Boolean, ByVal noClear As Boolean, rootCharge As String, level As Integer, parentId As Integer, maxLevel As Integer, inOutKombiniert As Boolean) As Boolean
      Try
        Dim start As DateTime
        Dim ende As DateTime
        Dim nach As DateTime

        start = Now

        ' For example, a caller passing jobId = 0 gets a new ID here and sees it after the call
        ' returns.
        If jobId <= 0 Then
          jobId = GetWareneinsatzJobId(man)
        End If

        ' The delete runs before the clearOnly check, so clearOnly = True with noClear = False
        ' empties the job and returns.
        If Not noClear Then
          ClearWareneinsatz(man, jobId)
        End If

        If clearOnly Then
          Return True
        End If

        'queries
        Dim query As Renlarex.OfficeLine.Data.IGenericCommand = ChargenWareneinsatzSql.FillTableWareneinsatzOutNew2(man, artikel, auspraegungId, charge, mitPpsRueck, mitPaletten, maxAnzahlPpsRueckmeldungen, noDetails, jobId, rootCharge, level, parentId, maxLevel, inOutKombiniert)
        ' The stored procedure can run long, so the timeout is lifted on the shared connection
        ' settings. The Finally block sets NoTimeout to False again even when the procedure
        ' throws, so later commands on this connection do not keep running without a limit.
        man.MainDevice.GenericConnection.ConnectionSettings.NoTimeout = True
        Try
          query.ExecuteNonQuery()
        Finally
          man.MainDevice.GenericConnection.ConnectionSettings.NoTimeout = False
        End Try

        ende = Now
        nach = Now
        ' Timing is printed only in debug mode; DateDiff with "s" counts whole seconds, so a 900
        ' ms run shows 0.
        If Bfct.IsDebugMode() Then
          Dim msg As String = String.Format("Dauer der Datenaufbereitung:{0}SQL-Abfrage: {1} Sekunden{0}insgesamt: {2} Sekunden", Environment.NewLine, CStr(DateDiff("s", start, ende)), CStr(DateDiff("s", start, nach)))
          Debug.Print(msg)
        End If
        Return True
      Catch ex As Exception
        Throw
      End Try

    End Function

    ''' <summary>
    ''' The select filters on the same connection and job as the fill, so jobId must be the value
    ''' FillTableWareneinsatzOutNew2 used or returned.
    ''' </summary>
    Public Shared Function ChargenWareneinsatzResultReader(ByVal man As Engine.Mandant, ByVal jobId As Integer, modus As Basic.abaEnumChargen.WareneinsatzModes) As Renlarex.OfficeLine.Data.IGenericReader
      Return man.MainDevice.GenericConnection.ExecuteReader(ChargenWareneinsatzSql.ChargenWareneinsatzResultSelect(man, jobId, modus))
    End Function

    ''' <summary>
    ''' Builds the insert command and executes it at once, adding one row per call.
    ''' </summary>
    Public Shared Sub InsertChargenWareneinsatz(ByVal man As Engine.Mandant, artikel As String, auspraegungId As Integer, charge As String, weArtikel As String, weAuspraegungId As Integer, weCharge As String, arbeitsplatz As String, datum As Date, bemerkungen As String, machineID As String, wareneinsatzID As Integer)
        ChargenWareneinsatzSql.ChargenWareneinsatzInsertCommand(man, artikel, auspraegungId, charge, weArtikel, weAuspraegungId, weCharge, arbeitsplatz, datum, bemerkungen, machineID, wareneinsatzID).ExecuteNonQuery()
    End Sub

End Class

Public Class ChargenWareneinsatzSql

  ''' <summary>
  ''' Each positive ID adds one condition through ClauseAnd; zero or negative IDs add nothing. The
  ''' numbers are formatted into the SQL text, not bound as parameters. Example: connId 5, jobId 0
  ''' gives only the "ConnID = 5" condition.
  ''' </summary>
  Public Shared Function GetWareneinsatzClause(connId As Integer, jobId As Integer) As String
    Dim clause As String = ""
    If connId > 0 Then
      clause = Core.Tools.SqlStrings.ClauseAnd(clause.ToString, String.Format("ConnID = {0}", connId))
    End If
    If jobId > 0 Then
      clause = Core.Tools.SqlStrings.ClauseAnd(clause.ToString, String.Format("JobID = {0}", jobId))
    End If
    Return clause
  End Function

  ''' <summary>
  ''' With jobId = 0 only the connection condition remains, so the delete takes every row of this
  ''' connection.
  ''' </summary>
  Public Shared Function ClearWareneinsatzCommand(ByVal man As Engine.Mandant, ByVal jobId As Integer) As Renlarex.OfficeLine.Data.IGenericCommand
    Dim whereClause As String = GetWareneinsatzClause(man.MultiUserServiceMain.ConnectionId, jobId)
    Dim sb As New System.Text.StringBuilder
    sb.AppendFormat("DELETE FROM {0}", "tAbaWareneinsatz")
    sb.AppendFormat(" WHERE {0}", whereClause)

    Return man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
  End Function

  ''' <summary>Fills the work table with where the batch went, for this connection and job: 025's procedure
  ''' abaWareneinsatzFillChargenWareneinsatzOut, or ...InOut (mode 1) when inOutKombiniert, as 025's WareneinsatzData calls them.</summary>
  Public Shared Function FillTableWareneinsatzOutNew2(ByVal man As Engine.Mandant, artikel As String, auspraegungId As Integer, charge As String, mitPpsRueck As Boolean, mitPaletten As Boolean, ByVal maxAnzahlPpsRueckmeldungen As Integer, noDetails As Boolean, jobId As Integer, rootCharge As String, level As Integer, parentId As Integer, maxLevel As Integer, inOutKombiniert As Boolean) As Renlarex.OfficeLine.Data.IGenericCommand
    ' MainDevice is cast to GenericDevice to reach CreateStoredProcCommand. inOutKombiniert picks
    ' the InOut procedure, otherwise the Out procedure. Modus is always sent as 1 and StrukturID
    ' as 0. Each Boolean flag is sent as a Short, 1 for True and 0 for False.
    Dim cmd = CType(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateStoredProcCommand(If(inOutKombiniert, "dbo.abaWareneinsatzFillChargenWareneinsatzInOut", "dbo.abaWareneinsatzFillChargenWareneinsatzOut"))
    cmd.AppendInParameter("ConnID", GetType(Integer), man.MultiUserServiceMain.ConnectionId)
    cmd.AppendInParameter("JobID", GetType(Integer), jobId)
    cmd.AppendInParameter("Modus", GetType(Short), 1)
    cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
    cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
    cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
    cmd.AppendInParameter("Charge", GetType(String), charge)
    cmd.AppendInParameter("RootCharge", GetType(String), rootCharge)
    cmd.AppendInParameter("Ebene", GetType(Integer), level)
    cmd.AppendInParameter("MaxEbene", GetType(Integer), maxLevel)
    cmd.AppendInParameter("ParentID", GetType(Integer), parentId)
    cmd.AppendInParameter("StrukturID", GetType(Integer), 0)
    cmd.AppendInParameter("MitPps", GetType(Short), If(mitPpsRueck, 1, 0))
    cmd.AppendInParameter("MaxAnzahlRueckmeldungen", GetType(Integer), maxAnzahlPpsRueckmeldungen)
    cmd.AppendInParameter("MitPaletten", GetType(Short), If(mitPaletten, 1, 0))
    cmd.AppendInParameter("Kumuliert", GetType(Short), If(noDetails, 1, 0))
    Return cmd
  End Function

  ''' <summary>Erstellt das Select-Statement für die Summierung der ausgewählten Daten in der Ergebnistabelle</summary>
  ''' <returns>Erstellen der SELECT-Anweisung für die Summierung der ausgewählten Daten in der Ergebnistabelle.</returns>
  ''' <remarks>#64781</remarks>
  Friend Shared Function ChargenWareneinsatzResultSelect(ByVal man As Engine.Mandant, jobId As Integer, modus As Basic.abaEnumChargen.WareneinsatzModes) As String

    ' Uses the same connection and job filter as the delete, so the select sees exactly the rows
    ' that one run produced.
    Dim whereClause As String = GetWareneinsatzClause(man.MultiUserServiceMain.ConnectionId, jobId)

    Dim sb As New System.Text.StringBuilder
    sb.Append("SELECT")
    ' ModeWEArtikel selects the WE columns; every other mode selects Artikelnummer, AuspraegungID
    ' and Charge. The GROUP BY below must list the same three columns as the select.
    If modus = Basic.abaEnumChargen.WareneinsatzModes.ModeWEArtikel Then
      sb.Append(" WEArtikelnummer, WEAuspraegungID, WECharge")
    Else
      sb.Append(" Artikelnummer, AuspraegungID, Charge")
    End If
    sb.AppendFormat(" FROM {0} WHERE {1}", "tAbaWareneinsatz", whereClause)
    If modus = Basic.abaEnumChargen.WareneinsatzModes.ModeWEArtikel Then
      sb.Append(" GROUP BY WEArtikelnummer, WEAuspraegungID, WECharge")
    Else
      sb.Append(" GROUP BY Artikelnummer, AuspraegungID, Charge")
    End If
    ' Grouping merges duplicate combinations, and MIN(ID) orders each group by its first row.
    ' Example: rows ID 3 with A, ID 5 with B, ID 7 with A give A first (min 3), then B (min 5).
    sb.Append(" ORDER BY MIN(ID)")

    Return sb.ToString
  End Function

  Public Shared Function ChargenWareneinsatzInsertCommand(ByVal man As Engine.Mandant, artikel As String, auspraegungId As Integer, charge As String, weArtikel As String, weAuspraegungId As Integer, weCharge As String, arbeitsplatz As String, datum As Date, bemerkungen As String, machineID As String, wareneinsatzID As Integer) As Renlarex.OfficeLine.Data.IGenericCommand
    Dim sql As New System.Text.StringBuilder
    ' The column list and the @ placeholders must stay in the same order and count; each
    ' placeholder is bound by name below.
    sql.Append("INSERT INTO dalnoViaWareneinsatz ( Mandant, MachineID, WareneinsatzID, Artikelnummer, AuspraegungID, Charge, WEArtikelnummer, WEAuspraegungID, WECharge")
    sql.Append(", Datum, Bemerkungen, Arbeitsplatznummer")
    sql.Append(", StatusBearbeiter, StatusDatum )")
    sql.Append(" VALUES ( @Mandant, @MachineID, @WareneinsatzID, @Artikelnummer, @AuspraegungID, @Charge, @WEArtikelnummer, @WEAuspraegungID, @WECharge")
    sql.Append(", @Datum, @Bemerkungen, @Arbeitsplatznummer")
    sql.Append(", @StatusBearbeiter, @StatusDatum )")

    Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString())

    cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
    cmd.AppendInParameter("MachineID", GetType(String), machineID)
    cmd.AppendInParameter("WareneinsatzID", GetType(Integer), wareneinsatzID)

    cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
    cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
    cmd.AppendInParameter("Charge", GetType(String), charge)

    cmd.AppendInParameter("WEArtikelnummer", GetType(String), weArtikel)
    cmd.AppendInParameter("WEAuspraegungID", GetType(Integer), weAuspraegungId)
    cmd.AppendInParameter("WECharge", GetType(String), weCharge)

    ' A date that IsValidDate rejects is sent as DBNull, so the Datum column receives NULL instead
    ' of that value.
    If Core.Tools.DateTimeHelper.IsValidDate(datum) Then
      cmd.AppendInParameter("Datum", GetType(Date), datum)
    Else
      cmd.AppendInParameter("Datum", GetType(Date), DBNull.Value)
    End If

    cmd.AppendInParameter("Bemerkungen", GetType(String), bemerkungen)
    cmd.AppendInParameter("Arbeitsplatznummer", GetType(String), arbeitsplatz)
    ' These two status columns come from the current user name and AppDate, not from the caller's
    ' arguments.
    cmd.AppendInParameter("StatusBearbeiter", GetType(String), man.Benutzer.Name)
    cmd.AppendInParameter("StatusDatum", GetType(Date), belnetor.OfficeLine.Integration.BasicFunctions.AppDate)

    Return cmd

  End Function


End Class
