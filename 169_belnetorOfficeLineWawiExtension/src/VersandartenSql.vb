' Builds SQL commands for the table abaVersandarten, where a row is identified by the client id
' and the Versandart key. GetClause produces the shared WHERE text, and the select, delete and
' save builders paste it into their statements. SaveCommand emits one batch that either inserts or
' updates. Its column list and its parameter list both come from the same template, with one entry
' per user-defined field. FillCommand then appends a typed parameter under each of those names.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Info

''' <summary>
''' Datenbankoperationen für abaVersandarten Objekt
''' </summary>
Public Class VersandartenSql

  ''' <summary>
  ''' Generiert eine Where-Klausel, die eine
  ''' eindeutige Zuordnung auf eine Versandart herstellt.
  ''' </summary>
  ''' <param name="man"></param>
  ''' <param name="key"></param>
  ''' <returns>Where-Klausel</returns>
  Public Shared Function GetClause(ByVal man As Mandant, ByVal key As String) As String

    ' Creates a temporary command and appends both key parameters to it. It returns the command's
    ' DynamicSql text, not the command itself. VersandartSelectCommand and DeleteCommand add no
    ' parameters of their own, so they depend on this string alone.
    Dim bld As New Text.StringBuilder

    ' These placeholder names must match the names passed to AppendInParameter below.
    bld.Append("Mandant = @Mandant AND Versandart = @Versandart")

    Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(bld.ToString)
    cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
    cmd.AppendInParameter("Versandart", GetType(String), key)
    Return CStr(cmd.DynamicSql)

  End Function

  ''' <summary>
  ''' Select Command für eine Versandart generieren
  ''' </summary>
  ''' <param name="man"></param>
  ''' <param name="key"></param>
  Public Shared Function VersandartSelectCommand(ByVal man As Mandant, ByVal key As String) As IGenericCommand

    If IsNullOrEmpty(key) Then Throw New ArgumentNullException(NameOf(key), My.Resources.Resources.err_Schluessel_fuer_Versandart_nicht_angegeben)

    Dim clause = GetClause(man, key)

    Dim bld As New Text.StringBuilder
    ' ReadUncommitted lets the read proceed without waiting on locks held by other transactions,
    ' so it can return rows that are not yet committed.
    bld.Append("SELECT * FROM abaVersandarten  WITH(ReadUncommitted)")
    bld.AppendFormat(" WHERE {0}", clause)

    Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(bld.ToString)

    Return cmd

  End Function

  Public Shared Function DeleteCommand(ByVal man As Mandant, ByVal key As String) As IGenericCommand

    Dim clause = GetClause(man, key)

    Dim bld As New Text.StringBuilder
    bld.AppendFormat("DELETE FROM abaVersandarten WHERE {0}", clause)

    Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(bld.ToString)

    Return cmd

  End Function


  ''' <summary>
  ''' Produces an upsert: INSERT when no row matches the key, otherwise UPDATE of that row. Both
  ''' branches share the parameters added by FillCommand.
  ''' </summary>
  Public Shared Function SaveCommand(ByVal man As Mandant, ByVal versandart As abaVersandart) As IGenericCommand
    Dim bld As New Text.StringBuilder
    Dim clause = String.Empty

    ' The key comes from the object itself, so the UPDATE branch writes the same Mandant and
    ' Versandart values back.
    clause = VersandartenSql.GetClause(man, versandart.Versandart)

    bld.AppendFormat("IF NOT EXISTS (SELECT 1 FROM abaVersandarten WHERE {0})", clause.ToString)
    bld.Append(" BEGIN ")
    bld.Append(" INSERT INTO abaVersandarten ( ")
    ' InsertTemplate is formatted twice, first with "" for the column names and then with "@" for
    ' the parameters. For example, a user field USER_X gives the columns "Mandant, …, GruppenTyp,
    ' USER_X" and the values "@Mandant, …, @GruppenTyp, @USER_X".
    bld.Append(String.Format(InsertTemplate(versandart), ""))
    bld.Append(") VALUES (")
    bld.Append(String.Format(InsertTemplate(versandart), "@"))
    bld.Append(")")
    bld.Append(" END ")
    bld.Append(" ELSE ")
    bld.Append(" BEGIN ")
    bld.Append(" UPDATE abaVersandarten SET  ")
    bld.Append(UpdateTemplate(versandart))
    bld.AppendFormat(" WHERE {0}", clause)
    bld.Append(" END ")

    Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(bld.ToString, True)

    ' Parameters must be added after the SQL text exists. Their names must cover every placeholder
    ' emitted by the two templates.
    FillCommand(man, versandart, cmd)

    Return cmd

  End Function

  Private Shared Function UpdateTemplate(ByVal versandart As abaVersandart) As String
    Dim bld As New Text.StringBuilder

    bld.Append(" Mandant = @Mandant")
    bld.Append(", Versandart = @Versandart")
    bld.Append(", Versender = @Versender")
    bld.Append(", Versendungsart = @Versendungsart")
    bld.Append(", GruppenTyp = @GruppenTyp")
    For Each up As UserDefinedField In versandart.UserProperties
      bld.AppendFormat(", {0} = @{0}", up.Name)
    Next

    Return bld.ToString
  End Function

  ''' <summary>
  ''' Leaves {0} in front of every name so the caller can turn the same list into columns or
  ''' parameters.
  ''' </summary>
  Private Shared Function InsertTemplate(ByVal versandart As abaVersandart) As String
    Dim bld As New Text.StringBuilder

    bld.Append(" {0}Mandant")
    bld.Append(", {0}Versandart")
    bld.Append(", {0}Versender")
    bld.Append(", {0}Versendungsart")
    bld.Append(", {0}GruppenTyp")
    For Each up As UserDefinedField In versandart.UserProperties
      bld.Append(", {0}")
      bld.Append(up.Name)
    Next

    Return bld.ToString
  End Function

  ''' <summary>
  ''' Maps each user field's Typ to a parameter type. Bit and Byte become Int16, Integer becomes
  ''' Int32, Numeric becomes Decimal and Text becomes String. Nothing or DBNull is sent as DBNull.
  ''' </summary>
  Private Shared Sub FillCommand(ByVal man As Mandant, ByVal versandart As abaVersandart, ByVal command As IGenericCommand)

    command.AppendInParameter("Mandant", GetType(Int16), man.Id)
    command.AppendInParameter("Versandart", GetType(String), versandart.Versandart)
    command.AppendInParameter("Versender", GetType(String), versandart.Versender)
    command.AppendInParameter("Versendungsart", GetType(Int16), CShort(versandart.Versendungsart))
    command.AppendInParameter("GruppenTyp", GetType(Int32), versandart.GruppenTyp)
    For Each up As UserDefinedField In versandart.UserProperties

      Select Case up.Typ

        Case UserDefinedFieldType.Bit, UserDefinedFieldType.Byte

          If up.Value Is DBNull.Value Or up.Value Is Nothing Then
            command.AppendInParameter(up.Name, GetType(Int16), DBNull.Value)
          Else
            command.AppendInParameter(up.Name, GetType(Int16), ConversionHelper.ToInt16(up.Value))
          End If


        Case UserDefinedFieldType.Integer

          If up.Value Is DBNull.Value Or up.Value Is Nothing Then
            command.AppendInParameter(up.Name, GetType(Int16), DBNull.Value)
          Else
            command.AppendInParameter(up.Name, GetType(Int32), ConversionHelper.ToInt32(up.Value))
          End If

        Case UserDefinedFieldType.Numeric

          If up.Value Is DBNull.Value Or up.Value Is Nothing Then
            command.AppendInParameter(up.Name, GetType(Decimal), DBNull.Value)
          Else
            command.AppendInParameter(up.Name, GetType(Decimal), ConversionHelper.ToDecimal(up.Value))
          End If

        Case UserDefinedFieldType.DateTime
          ' Date fields are checked with IsValidDate rather than a null check. Any value it
          ' rejects is stored as DBNull.
          If Not DateTimeHelper.IsValidDate(up.Value) Then
            command.AppendInParameter(up.Name, GetType(DateTime), DBNull.Value)
          Else
            command.AppendInParameter(up.Name, GetType(DateTime), ConversionHelper.ToDateTime(up.Value))
          End If

        Case UserDefinedFieldType.Text
          If up.Value Is DBNull.Value Or up.Value Is Nothing Then
            command.AppendInParameter(up.Name, GetType(String), DBNull.Value)
          Else
            command.AppendInParameter(up.Name, GetType(String), ConversionHelper.ToString(up.Value))
          End If

      End Select

    Next
  End Sub
End Class
