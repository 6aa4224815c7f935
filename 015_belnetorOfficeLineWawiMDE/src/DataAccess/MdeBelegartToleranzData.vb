' Reads tolerance rules for MDE document types from abaMdeBelegartenToleranzen and turns each row
' into a MdeBelegartToleranzItem. The public Read overloads pick a GetSelectCommand overload,
' execute it and map every row through ReadItem into a new list. Filtering happens in SQL. Rows
' with Mandant -1 apply to every Mandant. The stored Kennzeichen, KtoGruppe and Kto columns act as
' patterns in which '*' is a wildcard matched against the given values.
Imports belnetor.OfficeLine.Wawi.MDE.Entity
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Namespace DataAccess
Public Class MdeBelegartToleranzData

  ''' <summary>
  ''' Returns the rules whose Kennzeichen pattern matches mdeBelegkennzeichen, optionally only
  ''' active ones. No matching rows gives an empty list.
  ''' </summary>
  Public Shared Function Read(man As Mandant, mdeBelegkennzeichen As String, onlyActive As Boolean) As IList(Of MdeBelegartToleranzItem)
    Try
      Dim result As IList(Of MdeBelegartToleranzItem) = New List(Of MdeBelegartToleranzItem)
      Using reader As IGenericReader = GetSelectCommand(man, mdeBelegkennzeichen, onlyActive).ExecuteReader()
        While reader.Read()
          result.Add(ReadItem(reader))
        End While
      End Using
      Return result
    Catch ex As Exception
      Throw
    End Try

  End Function

  ''' <summary>
  ''' Returns every rule of this Mandant plus the global ones, without any pattern or Aktiv filter.
  ''' </summary>
  Public Shared Function Read(man As Mandant) As IList(Of MdeBelegartToleranzItem)
    Try
      Dim result As IList(Of MdeBelegartToleranzItem) = New List(Of MdeBelegartToleranzItem)
      Using reader As IGenericReader = GetSelectCommand(man).ExecuteReader()
        While reader.Read()
          result.Add(ReadItem(reader))
        End While
      End Using
      Return result
    Catch ex As Exception
      Throw
    End Try

  End Function

  Private Shared Function ReadItem(reader As IGenericReader) As MdeBelegartToleranzItem
    ' Column order follows the MdeBelegartToleranzItem constructor. The percentage limits may be
    ' NULL, and AbweichenderModus is stored as a small integer and cast to MdeToleranzModus.
    Dim item As New MdeBelegartToleranzItem(reader.GetInt32("ID"), reader.GetString("Kennzeichen"), reader.GetInt16("Mandant"), reader.GetString("KtoGruppe"), reader.GetString("Kto"), reader.GetString("Artikelgruppe"), reader.GetString("Artikelnummer"),
                                            reader.GetInt32("AuspraegungId"), reader.GetString("Mengeneinheit"),
                                            reader.GetNullableDecimal("UnterlieferungProzent"), reader.GetNullableDecimal("UeberlieferungProzent"), reader.GetBoolean("Aktiv"), CType(reader.GetInt16("AbweichenderModus"), MdeEnum.MdeToleranzModus), reader.GetString("Kommentar"))
    Return item
  End Function

  Private Shared Function GetSelectCommand(man As Mandant) As IGenericCommand

    Dim clause As String = "(Mandant = -1 OR Mandant = @Mandant)"
    Dim sql As String = "SELECT * FROM abaMdeBelegartenToleranzen WHERE " & clause
    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    Return cmd
  End Function

  Private Shared Function GetSelectCommand(man As Mandant, mdeBelegkennzeichen As String, onlyActive As Boolean) As IGenericCommand

    Dim clause As String = GetClause(onlyActive)
    Dim sql As String = "SELECT * FROM abaMdeBelegartenToleranzen WHERE " & clause
    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Kennzeichen", GetType(String), mdeBelegkennzeichen)
    Return cmd
  End Function

  ''' <summary>
  ''' Adds account-group and account pattern matching on top of the Kennzeichen filter.
  ''' </summary>
  Private Shared Function GetSelectCommand(man As Mandant, mdeBelegkennzeichen As String, ktoGruppe As String, kto As String, onlyActive As Boolean) As IGenericCommand

    Dim clause As String = GetClauseKto(onlyActive)
    Dim sql As String = "SELECT * FROM abaMdeBelegartenToleranzen WHERE " & clause
    Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("KtoGruppe", GetType(String), ktoGruppe)
    cmd.AppendInParameter("Kto", GetType(String), kto)
    cmd.AppendInParameter("Kennzeichen", GetType(String), mdeBelegkennzeichen)
    Return cmd
  End Function

  Private Shared Function GetClause(onlyActive As Boolean) As String
    ' The pattern sits in the column and the value in the parameter. A stored "VL*" becomes "VL%"
    ' and matches "VLA". A NULL parameter is compared as '', which matches only patterns such as
    ' '*' or ''.
    Dim clause = "(Mandant = -1 OR Mandant = @Mandant) AND ISNULL(@Kennzeichen, '') LIKE REPLACE(Kennzeichen, '*', '%')"
    If (onlyActive) Then
      ' Active rows are stored with Aktiv = -1.
      clause = clause & " AND Aktiv = -1"
    End If
    Return clause
  End Function

  Private Shared Function GetClauseKto(onlyActive As Boolean) As String
    Dim clause = GetClause(onlyActive)
    ' KtoGruppe and Kto patterns work like Kennzeichen: '*' becomes '%' and NULL parameters count
    ' as ''.
    clause = clause & " AND ISNULL(@KtoGruppe, '') LIKE REPLACE(KtoGruppe, '*', '%') AND ISNULL(@Kto, '') LIKE REPLACE(Kto, '*', '%')"
    Return clause
  End Function

End Class
End Namespace
