' Loads batch (Charge) details, namely expiry date, creation date and release status, from the
' ELBELORChargen table into ChargenInfo objects for the current Mandant. GetChargenInfoList builds
' one entry per distinct batch of an article. It then hands the whole list to the bulk
' ReadChargenInfo, which groups entries by article and AuspraegungId and runs one IN query per
' group. The single-entry ReadChargenInfo queries one batch directly. Both paths end in
' FillChargenInfo, which copies the current reader row onto an entry and derives its one-letter
' ChargeStatus.
Imports belnetor.OfficeLine.Wawi.MDE.Entity
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration

Namespace DataAccess
Public Class ChargenInfoData

  ''' <summary>
  ''' Throws on a null Mandant, a blank article number or a null batch list. Otherwise it returns
  ''' one filled entry per distinct batch, so an empty batch list yields an empty result without
  ''' querying.
  ''' </summary>
  Public Shared Function GetChargenInfoList(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal chargenList As IList(Of String)) As IList(Of ChargenInfo)
    If man Is Nothing Then
      Throw New ArgumentNullException("man")
    End If
    If String.IsNullOrWhiteSpace(artikelnummer) Then
      Throw New ArgumentNullException("artikelnummer")
    End If
    If chargenList Is Nothing Then
      Throw New ArgumentNullException("chargenList")
    End If

    ' Computed once per call and shared by every entry's constructor.
    Dim chargenMitArtikelVarianten = MdeChargenFunctions.ChargeMitArtikelVarianten(man)

    Dim result As IList(Of ChargenInfo) = New List(Of ChargenInfo)
    ' Distinct uses the default, case-sensitive string comparison, so "a1" and "A1" become two
    ' entries.
    For Each charge In (chargenList.Distinct())
      Dim chargenInfo = New ChargenInfo(artikelnummer, auspraegungId, charge, chargenMitArtikelVarianten)
      result.Add(chargenInfo)
    Next

    ' One bulk read fills all entries in place; entries with no matching ELBELORChargen row keep their
    ' constructor defaults.
    ReadChargenInfo(man, result)

    Return result
  End Function

  Public Shared Sub ReadChargenInfo(ByVal man As Mandant, ByVal chargenInfo As ChargenInfo)
    If man Is Nothing Then
      Throw New ArgumentNullException("man")
    End If
    If chargenInfo Is Nothing Then
      Throw New ArgumentNullException("chargenInfo")
    End If

    Dim clause As String
    ' SupportsAuspraegungId decides whether AuspraegungID appears in the filter and the select
    ' list. The AuspraegungID parameter is appended below in both cases.
    If chargenInfo.SupportsAuspraegungId Then
      clause = "Mandant=@Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID AND Charge = @Charge"
    Else
      clause = "Mandant=@Mandant AND Artikel = @Artikel AND Charge = @Charge"
    End If
    Dim sql As String = "SELECT Mandant, Artikel, Charge"
    If chargenInfo.SupportsAuspraegungId Then
      sql += " , AuspraegungID"
    End If
    sql += " , Verfallsdatum, USER_ErstelltDatum, abaFreigabeStatus FROM ELBELORChargen  WITH(ReadUncommitted) WHERE " & clause
    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Artikel", GetType(String), chargenInfo.Artikelnummer)
    cmd.AppendInParameter("AuspraegungID", GetType(Int32), chargenInfo.AuspraegungId)
    cmd.AppendInParameter("Charge", GetType(String), chargenInfo.Charge)

    Using reader As IGenericReader = cmd.ExecuteReader()
      ' Only the first matching row is used. If no row matches, the entry keeps its current
      ' values.
      If reader.Read() Then
        FillChargenInfo(man, chargenInfo, reader)
      End If
    End Using
  End Sub

  ''' <summary>
  ''' Fills the given entries in place, with one query per (article, AuspraegungId) pair. Entries
  ''' without a matching row are left unchanged.
  ''' </summary>
  Friend Shared Sub ReadChargenInfo(ByVal man As Mandant, ByVal chargenInfoList As IList(Of ChargenInfo))
    If man Is Nothing Then
      Throw New ArgumentNullException("man")
    End If
    If chargenInfoList Is Nothing Then
      Throw New ArgumentNullException("chargenInfoList")
    End If

    Dim artikelnummerList As IList(Of String) = chargenInfoList.Select(Function(i) i.Artikelnummer).Distinct().ToList()
    For Each artikelnummer In artikelnummerList
      ' Copied into a local so the lambda captures this iteration's value.
      Dim artikelnummerLocal As String = artikelnummer
      ' Matching here ignores case, while the Distinct above does not.
      Dim list1 As IList(Of ChargenInfo) = chargenInfoList.Where(Function(i) String.Equals(i.Artikelnummer, artikelnummerLocal, StringComparison.InvariantCultureIgnoreCase)).ToList()

      'Chargen je AuspraegungId
      Dim auspraegungIdList As IList(Of Integer) = list1.Select(Function(i) i.AuspraegungId).Distinct().ToList()
      For Each auspraegungId In auspraegungIdList
        Dim auspraegungIdLocal As Integer = auspraegungId
        Dim list2 As IList(Of ChargenInfo) = list1.Where(Function(i) i.AuspraegungId = auspraegungIdLocal).ToList()

        Dim chargenList As IList(Of String) =
            list2.Select(Function(j) j.Charge).Distinct().ToList()
        ' Prevents building an empty IN () list.
        If Not chargenList.Any() Then
          Continue For
        End If

        Dim chargenParamList As New List(Of String)
        ' For three batches this yields "@Charge0, @Charge1, @Charge2", giving "Charge IN
        ' (@Charge0, @Charge1, @Charge2)".
        For index As Integer = 0 To chargenList.Count - 1
          chargenParamList.Add("@Charge" & index)
        Next
        Dim chargenListStr As String = String.Join(", ", chargenParamList)

        Dim clause As String
        ' The first entry of the whole list decides the query shape for every group.
        If chargenInfoList.FirstOrDefault().SupportsAuspraegungId Then
          clause = "Mandant=@Mandant AND Artikel = @Artikel AND AuspraegungID = @AuspraegungID"
        Else
          clause = "Mandant=@Mandant AND Artikel = @Artikel"
        End If
        clause += String.Format(" AND Charge IN ({0})", chargenListStr)
        Dim sql As String = "SELECT Mandant, Artikel, Charge"
        If chargenInfoList.FirstOrDefault().SupportsAuspraegungId Then
          sql += " , AuspraegungID"
        End If
        sql += " , Verfallsdatum, USER_ErstelltDatum, abaFreigabeStatus FROM ELBELORChargen  WITH(ReadUncommitted) WHERE " & clause
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Artikel", GetType(String), artikelnummer)
        cmd.AppendInParameter("AuspraegungID", GetType(Int32), auspraegungIdLocal)
        For index As Integer = 0 To chargenList.Count - 1
          cmd.AppendInParameter("Charge" & index, GetType(String), chargenList(index))
        Next

        Using reader As IGenericReader = cmd.ExecuteReader()
          While reader.Read()
            Dim chargeLocal As String = reader.GetString("Charge")
            ' A returned row fills every entry in the group whose Charge matches it ignoring case,
            ' including duplicates.
            Dim list3 = list2.Where(Function(i) String.Equals(i.Charge, chargeLocal, StringComparison.InvariantCultureIgnoreCase)).ToList()
            For Each chargenInfo In list3
              FillChargenInfo(man, chargenInfo, reader)
            Next
          End While
        End Using
      Next
    Next
  End Sub

  ''' <summary>
  ''' Expects the reader to be positioned on a row. The date columns are overwritten, with NULL
  ''' clearing them.
  ''' </summary>
  Friend Shared Sub FillChargenInfo(ByVal man As Mandant, ByVal chargenInfo As ChargenInfo, ByVal reader As IGenericReader)
    Try
      If Not reader.HasRows Then Return

      If reader.IsDBNull("Verfallsdatum") Then
        chargenInfo.Verfallsdatum = Nothing
      Else
        chargenInfo.Verfallsdatum = reader.GetDateTime("Verfallsdatum")
      End If

      If reader.IsDBNull("USER_ErstelltDatum") Then
        chargenInfo.ErstelltDatum = Nothing
      Else
        chargenInfo.ErstelltDatum = reader.GetDateTime("USER_ErstelltDatum")
      End If

      Dim freigabeStatus As Integer? = reader.GetNullableInt32("abaFreigabeStatus")
      ' A NULL status leaves any earlier FreigabeStatus in place, and ChargeStatus is then derived
      ' from that older value.
      If freigabeStatus.HasValue Then
        chargenInfo.FreigabeStatus = CType(freigabeStatus, abaEnum.abaFREIGABE_STATUS?)
      End If
      ' Maps FreigabeStatus 1 to "G", 3 to "F" and 4 to "S". Any other or missing status stays
      ' "U"; for example, status 2 gives "U".
      chargenInfo.ChargeStatus = "U"
      If chargenInfo.FreigabeStatus.HasValue Then
        If chargenInfo.FreigabeStatus = 1 Then
          chargenInfo.ChargeStatus = "G"
        End If
        If chargenInfo.FreigabeStatus = 3 Then
          chargenInfo.ChargeStatus = "F"
        End If
        If chargenInfo.FreigabeStatus = 4 Then
          chargenInfo.ChargeStatus = "S"
        End If
      End If
    Catch ex As Exception
      Throw
    End Try

  End Sub

End Class
End Namespace
