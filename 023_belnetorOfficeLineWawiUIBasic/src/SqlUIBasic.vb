' Builds, without running them, the SQL commands that store an import definition and its column
' definitions for a Mandant. Each save method emits one T-SQL batch that tests for the row with IF
' EXISTS and then either updates it or inserts it. The same WHERE clause from UIBasicDataProvider
' is used for both the test and the update. A third method deletes a definition's column rows.
' Every command is created on the connection of the Mandant's main device, with all values written
' into the SQL text as literals.
Imports belnetor.OfficeLine.Wawi.UI.Basic.BusinessLogic
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' Holds no state, so the shared methods can be called in any order; the caller executes the
''' returned commands.
''' </summary>
Public Class SqlUIBasic


#Region "Command: SaveImportDefinitionCommand"
    ''' <summary>
    ''' Upserts one row of abaUAIImportDefinition, keyed by the Mandant, ProgrammId and
    ''' DefinitionName that go into the clause. The insert writes the same three values into
    ''' Mandant, ProgrammID and Importdefinition.
    ''' </summary>
    Friend Shared Function SaveImportDefinitionCommand(ByVal man As Mandant, ByVal importDef As UiImportDefinition) As IGenericCommand

        ' The clause is built once and reused in the EXISTS test and in the UPDATE's WHERE, so the
        ' update targets the rows the test found.
        Dim clause As String = UIBasicDataProvider.GetImportDefinitionClause(man, importDef.ProgrammId, importDef.DefinitionName)
        Dim sql As New System.Text.StringBuilder()
        ' Fragments are joined with no line breaks, so each starts with spaces to keep tokens
        ' apart: " )" followed by "     BEGIN" gives " )     BEGIN".
        sql.Append(" IF EXISTS(")
        sql.AppendFormat(" SELECT 1 FROM abaUAIImportDefinition WHERE {0}", clause)
        ' AppendFormat with no placeholder adds the text unchanged, but a literal brace in such a
        ' fragment would have to be doubled or the call throws a FormatException.
        sql.AppendFormat(" )")
        sql.AppendFormat("     BEGIN")
        sql.AppendFormat("         UPDATE abaUAIImportDefinition")
        sql.AppendFormat("         SET")
        ' Numeric values such as ColumnSeparatorCode and Format go in unquoted through their
        ' string form, while text values are passed through SqlStrings.ToSqlString.
        sql.AppendFormat("             Spaltentitel = {0}", CInt(importDef.HasColumnTitles))
        sql.AppendFormat("             , Spaltentrennzeichen = {0}", importDef.ColumnSeparatorCode)
        sql.AppendFormat("             , Textbegrenzungszeichen = {0}", SqlStrings.ToSqlString(importDef.TextSeparatorCode))
        sql.AppendFormat("             , Dezimaltrennzeichen = {0}", SqlStrings.ToSqlString(importDef.DecimalSign))
        sql.AppendFormat("             , Format = {0}", importDef.Format)
        sql.AppendFormat("             , Oem2Ansi = {0}", CInt(importDef.Oem2Ansi))
        sql.AppendFormat("             , Utf8ToAnsi = {0}", CInt(importDef.Utf8ToAnsi))
        sql.AppendFormat("             , MdeBelegArtPositive = {0}", SqlStrings.ToSqlString(importDef.MdeBelegartPositive))
        sql.AppendFormat("             , MdeBelegArtNegative = {0}", SqlStrings.ToSqlString(importDef.MdeBelegartNegative))
        sql.AppendFormat("             , MdeBelegArtUmbuchung = {0}", SqlStrings.ToSqlString(importDef.MdeBelegartUmbuchung))
        sql.AppendFormat("             , Optionen = {0}", SqlStrings.ToSqlString(importDef.Options))
        sql.AppendFormat("         WHERE {0}", clause)
        sql.AppendFormat("     END")
        sql.AppendFormat(" ELSE")
        sql.AppendFormat("     BEGIN")
        sql.AppendFormat("         INSERT INTO abaUAIImportDefinition")
        sql.AppendFormat("         (Mandant, ProgrammID, Importdefinition")
        sql.AppendFormat("         , Spaltentitel, Spaltentrennzeichen")
        sql.AppendFormat("         , Textbegrenzungszeichen, Dezimaltrennzeichen")
        sql.AppendFormat("         , Format, Oem2Ansi, Utf8ToAnsi")
        sql.AppendFormat("         , MdeBelegArtPositive")
        sql.AppendFormat("         , MdeBelegArtNegative")
        sql.AppendFormat("         , MdeBelegArtUmbuchung")
        sql.AppendFormat("         , Optionen")
        sql.AppendFormat("         ) VALUES")
        sql.AppendFormat("         (")
        ' The key values come first in the column order declared above: Mandant id, ProgrammId as
        ' an integer, then the quoted definition name.
        sql.AppendFormat("         {0}, {1}, {2}", man.Id, CInt(importDef.ProgrammId), SqlStrings.ToSqlString(importDef.DefinitionName))
        sql.AppendFormat("         , {0}, {1}", CInt(importDef.HasColumnTitles), importDef.ColumnSeparatorCode)
        sql.AppendFormat("         , {0}, {1}", SqlStrings.ToSqlString(importDef.TextSeparatorCode), SqlStrings.ToSqlString(importDef.DecimalSign))
        sql.AppendFormat("         , {0}, {1}, {2}", importDef.Format, CInt(importDef.Oem2Ansi), CInt(importDef.Utf8ToAnsi))
        sql.AppendFormat("         , {0}", SqlStrings.ToSqlString(importDef.MdeBelegartPositive))
        sql.AppendFormat("         , {0}", SqlStrings.ToSqlString(importDef.MdeBelegartNegative))
        sql.AppendFormat("         , {0}", SqlStrings.ToSqlString(importDef.MdeBelegartUmbuchung))
        sql.AppendFormat("         , {0}", SqlStrings.ToSqlString(importDef.Options))
        sql.AppendFormat("         )")
        sql.AppendFormat("     END")

        ' Casts the main device to GenericDevice, which throws InvalidCastException if it is
        ' another device type. The command is only created here; nothing runs until the caller
        ' executes it.
        Return CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql.ToString, True)

    End Function
#End Region

#Region "Command: SaveImportDefinitionColumnCommand"
    ''' <summary>
    ''' Upserts one row of abaUAIImportDefinitionSpalten. The clause is narrowed by
    ''' importDefSpalte.Index, and the insert stores that index in the Spalte column. Saving twice
    ''' with the same index therefore updates a single row instead of adding a second one.
    ''' </summary>
    Friend Shared Function SaveImportDefinitionColumnCommand(ByVal man As Mandant, ByVal importDef As UiImportDefinition, ByVal importDefSpalte As UiImportDefinitionSpalte) As IGenericCommand

        Dim clause As String = UIBasicDataProvider.GetImportDefinitionSpaltenClause(man, importDef.ProgrammId, importDef.DefinitionName, importDefSpalte.Index)
        Dim sql As New System.Text.StringBuilder()
        sql.Append(" IF EXISTS(")
        sql.AppendFormat(" SELECT 1 FROM abaUAIImportDefinitionSpalten WHERE {0}", clause)
        sql.AppendFormat(" )")
        sql.AppendFormat("     BEGIN")
        sql.AppendFormat("         UPDATE abaUAIImportDefinitionSpalten")
        sql.AppendFormat("         SET")
        sql.AppendFormat("             Fieldname = {0}", SqlStrings.ToSqlString(importDefSpalte.Name))
        sql.AppendFormat("             , Bezeichnung = {0}", SqlStrings.ToSqlString(importDefSpalte.Description))
        ' Type is written as its Short value; the insert below uses CType(..., Short), which gives
        ' the same result.
        sql.AppendFormat("             , Datentyp = {0}", CShort(importDefSpalte.Type))
        sql.AppendFormat("             , Laenge = {0}", importDefSpalte.Size)
        sql.AppendFormat("             , Pflichtfeld = {0}", CShort(importDefSpalte.IstPflichtfeld))
        sql.AppendFormat("             , Optionen = {0}", SqlStrings.ToSqlString(importDefSpalte.Options))
        sql.AppendFormat("         WHERE {0}", clause)
        sql.AppendFormat("     END")
        sql.AppendFormat(" ELSE")
        sql.AppendFormat("     BEGIN")
        sql.AppendFormat("         INSERT INTO abaUAIImportDefinitionSpalten")
        sql.AppendFormat("         (Mandant, ProgrammID, Importdefinition, Spalte")
        sql.AppendFormat("         , Fieldname")
        sql.AppendFormat("         , Bezeichnung")
        sql.AppendFormat("         , Datentyp")
        sql.AppendFormat("         , Laenge")
        sql.AppendFormat("         , Pflichtfeld")
        sql.AppendFormat("         , Optionen")
        sql.AppendFormat("         ) VALUES")
        sql.AppendFormat("         (")
        ' Key order matches the column list: Mandant, ProgrammID, Importdefinition, Spalte, with
        ' the index unquoted.
        sql.AppendFormat("         {0}, {1}, {2}, {3}", man.Id, CInt(importDef.ProgrammId), SqlStrings.ToSqlString(importDef.DefinitionName), importDefSpalte.Index)
        sql.AppendFormat("         , {0}", SqlStrings.ToSqlString(importDefSpalte.Name))
        sql.AppendFormat("         , {0}", SqlStrings.ToSqlString(importDefSpalte.Description))
        sql.AppendFormat("         , {0}", CType(importDefSpalte.Type, Short))
        sql.AppendFormat("         , {0}", importDefSpalte.Size)
        sql.AppendFormat("         , {0}", CShort(importDefSpalte.IstPflichtfeld))
        sql.AppendFormat("         , {0}", SqlStrings.ToSqlString(importDefSpalte.Options))
        sql.AppendFormat("         )")
        sql.AppendFormat("     END")

        Return CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql.ToString, True)

    End Function
#End Region

#Region "Command: DeleteColumns"
    ''' <summary>
    ''' No column index is passed to the clause, so this removes every column row of the
    ''' definition. The definition row itself stays in abaUAIImportDefinition.
    ''' </summary>
    Friend Shared Function DeleteColumns(ByVal man As Mandant, ByVal importDef As UiImportDefinition) As IGenericCommand

        Dim clause As String = UIBasicDataProvider.GetImportDefinitionSpaltenClause(man, importDef.ProgrammId, importDef.DefinitionName)
        Dim sql As New System.Text.StringBuilder()

        ' A DELETE that matches no rows succeeds with zero rows affected, so this also works for a
        ' definition that has no columns.
        sql.AppendFormat("DELETE FROM abaUAIImportDefinitionSpalten WHERE {0}", clause)

        ' Built on the same main-device connection as the save commands.
        Return CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql.ToString, True)
    End Function
#End Region

End Class
