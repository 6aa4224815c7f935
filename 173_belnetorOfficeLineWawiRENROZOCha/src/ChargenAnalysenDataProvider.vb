' Saves and recomputes batch analyses with shared methods that build commands on the Mandant's
' main connection and run them. SaveChargenAnalyse validates the analysis, gives it an ID and a
' default reference, stamps the status fields and writes the row. It then calls RecalcBewertung
' and RefreshToleranz, which must run after the write because they read values the database
' computes from the stored row. The other members copy analysis characteristics, update an
' interval counter, check whether a characteristic already exists for a batch, and count analyses
' in an interval. Every catch block rethrows the exception unchanged.
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class ChargenAnalysenDataProvider

    Public Sub New()
    End Sub

    Public Shared Sub SaveChargenAnalyse(ByVal man As Mandant, ByVal chargenAnalyse As dalnoViaAnalyse)
        Try
            chargenAnalyse.ValidateValues()
            ' Only an ID of 0 or less gets a new number, drawn from the "dalnoViaAnalysen"
            ' counter. A positive ID is kept, so saving again reuses the existing analysis ID.
            If Not chargenAnalyse.AnalysenID > 0 Then
                chargenAnalyse.SetAnalysenId(BasicFunctions.GetChargenTan(man, "dalnoViaAnalysen", 1))
            End If
            ' An empty or null reference is stored as "EMPTY", the same default
            ' IstAnalysenMerkmalInChargeVorhanden uses, so a lookup without a reference finds rows
            ' saved without one.
            If String.IsNullOrEmpty(chargenAnalyse.AnalysenReferenz) Then
                chargenAnalyse.AnalysenReferenz = "EMPTY"
            End If
           
            ' The status user and time are overwritten on every save with the current user and
            ' local time (Now), so they record the last save, not the first.
            chargenAnalyse.StatusBearbeiter = man.Benutzer.Name
            chargenAnalyse.StatusDatum = Now
            Dim cmd = ChargenAnalysenSql.SaveCommand(man, chargenAnalyse)
            cmd.ExecuteNonQuery()

            ' This runs only after ExecuteNonQuery, so the rating is computed from the row just
            ' written. The rating is recalculated before the tolerance is refreshed.
            RecalcBewertung(man, chargenAnalyse)

            'Toleranz nach Datenbank Update aktualisieren
            RefreshToleranz(man, chargenAnalyse)

            ' This is reached only when every step succeeded. If any step throws, the exception is
            ' rethrown and Dirty keeps its earlier value.
            chargenAnalyse.Dirty = False
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Shared Sub RefreshToleranz(ByVal man As Mandant, ByVal chargenAnalyse As dalnoViaAnalyse)
        Try
            ' The flag is cleared first, so an analysis with ID 0, a query with no row, or a
            ' thrown exception leaves it as Nothing (unknown) instead of a stale value.
            chargenAnalyse.SetIstAusserToleranz(Nothing)
            If chargenAnalyse.AnalysenID = 0 Then
                Return
            End If
            Dim cmd = ChargenAnalysenSql.RefreshToleranzCommand(man, chargenAnalyse)
            Using rdr = cmd.ExecuteReader()
                If rdr.Read() Then
                    If rdr.IsDBNull("GetInToleranz") Then
                        chargenAnalyse.SetIstAusserToleranz(Nothing)
                    Else
                        ' The column is read as Int16 and inverted. For example, 1 (in tolerance)
                        ' gives IstAusserToleranz False, and 0 gives True. DBNull gives Nothing.
                        chargenAnalyse.SetIstAusserToleranz(Not ConversionHelper.ToBoolean(rdr.GetInt16("GetInToleranz")))
                    End If
                End If
                ' The explicit Close comes before the Using block disposes the reader.
                rdr.Close()
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Sub

    Public Shared Sub RecalcBewertung(ByVal man As Mandant, ByVal chargenAnalyse As dalnoViaAnalyse)
        Try
            ' The rating is reset before the command runs, so a failing command leaves it as
            ' Nothing.
            chargenAnalyse.SetBewertung(Nothing)
            Dim cmd = ChargenAnalysenSql.RecalcBewertungCommand(man, chargenAnalyse)
            cmd.ExecuteNonQuery()
            ' The result comes from the "returnvalue" parameter after execution. DBNull means no
            ' rating (Nothing); any other value is converted to Decimal.
            If Object.Equals(cmd.GetParameterValue("returnvalue"), DBNull.Value) Then
                chargenAnalyse.SetBewertung(Nothing)
            Else
                chargenAnalyse.SetBewertung(ConversionHelper.ToDecimal(cmd.GetParameterValue("returnvalue")))
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

#Region "add 2018-02-09"

    ''' <summary>
    ''' The reader is returned open, so the caller owns it and must dispose it.
    ''' </summary>
    Friend Shared Function ZZ_GetAnalysenMerkmaleForCopyReader(ByVal man As Mandant, ByVal artikel As String, ByVal referenz As String, ByVal mode As abaEnum.AnalysenCopyModes, ByVal istStuecklistenelement As Boolean, ByVal wiederholungsTyp As abaWiederholungsTyp, ByVal kto As String) As IGenericReader
        Return ChargenAnalysenSql.ZZ_SelectAnalysenMerkmaleForCopyCommand(man, artikel, referenz, mode, istStuecklistenelement, wiederholungsTyp, kto).ExecuteReader()
    End Function

    Friend Shared Sub InsertAnalysenMerkmalCopy(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal mode As abaEnum.AnalysenCopyModes, ByVal referenz As String, _
                                                           ByVal wiederholungsTyp As abaWiederholungsTyp, ByVal wiederholungsId As Integer, ByVal reader As IGenericReader, _
                                                           ByVal merkmalId As Integer, ByVal isNullable As Boolean, ByVal merkmalTyp As obvetorEnum.olUserType, ByVal probenPalette As String, ByVal probenQuelle As String)
        Try
            ChargenAnalysenSql.InsertAnalysenMerkmalCopyCommand(man, artikel, auspraegungId, charge, mode, referenz, wiederholungsTyp, wiederholungsId, reader, merkmalId, isNullable, merkmalTyp, probenPalette, probenQuelle).ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Friend Shared Sub UpdateIntervallCounterArtikelAnalysemerkmal(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal merkmalId As Integer, _
                                                                   ByVal counter As Int16, ByVal istKontoAnalysenmerkmal As Boolean)
        Try
            Dim where As New Text.StringBuilder()
            where.Append("Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID")

            Dim q As New Text.StringBuilder()
            ' The flag selects the account-specific table or the article table. Both are updated
            ' with the same SET and WHERE columns.
            If istKontoAnalysenmerkmal Then
                q.AppendFormat("UPDATE {0}", "abaArtikelAnalysenMerkmaleKto")
            Else
                q.AppendFormat("UPDATE {0}", "abaArtikelAnalysenMerkmale")
            End If
            q.Append(" SET AnalyseIntervallCounter = @AnalyseIntervallCounter")
            q.AppendFormat(" WHERE {0}", where.ToString())

            Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(q.ToString())
            cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
            cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
            cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
            cmd.AppendInParameter("MerkmalID", GetType(Integer), merkmalId)
            ' The Int16 counter is widened and bound as an Integer parameter. The update matches
            ' on Mandant, Artikelnummer, AuspraegungID and MerkmalID together.
            cmd.AppendInParameter("AnalyseIntervallCounter", GetType(Integer), counter)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' The default "EMPTY" matches the placeholder SaveChargenAnalyse stores for a missing
    ''' reference. A caller passing an empty string would not match those rows.
    ''' </summary>
    Public Shared Function IstAnalysenMerkmalInChargeVorhanden(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal merkmalID As Integer, Optional ByVal referenz As String = "EMPTY") As Boolean
        Dim where As New Text.StringBuilder()
        where.Append("Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID")
        where.Append(" AND Charge = @Charge")
        where.Append(" AND MerkmalID = @MerkmalID")
        where.Append(" AND AnalysenReferenz = @AnalysenReferenz")
        ' This command holds only the WHERE condition. RowExists checks dalnoViaAnalysen for a
        ' MerkmalID row matching it.
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(where.ToString())
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        cmd.AppendInParameter("Charge", GetType(String), charge)
        cmd.AppendInParameter("MerkmalID", GetType(Integer), merkmalID)
        cmd.AppendInParameter("AnalysenReferenz", GetType(String), referenz)
        Return man.MainDevice.Lookup.RowExists("MerkmalID", "dalnoViaAnalysen", cmd.DynamicSql)
    End Function

    ''' <summary>
    ''' liefert Anzahl der Analysen, die in den Intervall fallen
    ''' </summary>
    Public Shared Function AnzahlAnalysenImIntervallZeitraum(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal merkmalId As Integer, _
                                                           ByVal intervallAnzahl As Integer, ByVal intervallModus As abaEnum.AnalyseIntervallModus) As Integer
        ' Only the first row's "Anzahl" column is read. If the query returns no row, the Using
        ' block disposes the reader and the method returns 0.
        Using reader As IGenericReader = ChargenAnalysenSql.SelectAnzahlAnalysenImIntervallZeitraumCommand(man, artikelnummer, auspraegungId, merkmalId, intervallAnzahl, intervallModus).ExecuteReader()
            If reader.Read() Then
                Return reader.GetInt32("Anzahl")
            End If
        End Using
        Return 0
    End Function

#End Region

End Class
