' Loads an export definition for a Mandant in two steps. GetDefinition reads the header row by id
' and, only if one is found, deepload appends that definition's field rows to its Fields. Both
' queries filter on the Mandant's Id and the definition id, and both run through the Mandant's
' MainDevice generic connection, so the header and its fields come from the same Mandant.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports System.Text


Public Class ExportDefinitionData

    Const _tableExportDefinition As String = "abaExportDefinition"
    Const _tableExportDefinitionFields As String = "abaExportDefinitionFields"

    ''' <summary>
    ''' Returns Nothing when no header row exists for this Mandant and id, and the fields query is
    ''' then skipped.
    ''' </summary>
    Public Shared Function GetDefinition(ByVal man As Mandant, ByVal id As Integer) As ExportDefinition
        Dim myExportDefinition As ExportDefinition = Nothing

        myExportDefinition = getDefinitionById(man, id)
        If Not myExportDefinition Is Nothing Then
            deepload(man, myExportDefinition)
        End If

        Return myExportDefinition
    End Function

    Private Shared Function getDefinitionById(ByVal man As Mandant, ByVal id As Integer) As ExportDefinition

        Dim sSql As New StringBuilder
	Dim myExportDefinition As ExportDefinition = Nothing

        sSql.AppendFormat("SELECT * FROM {0} WHERE Mandant = {1} AND ExportDefinitionId = {2}", _tableExportDefinition, man.Id, id)
        Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sSql.ToString)
            ' Only the first matching row is read, and any further rows with the same id are
            ' ignored.
            If rs.Read Then
                ' The object takes the requested id rather than a value read back from the row.
                myExportDefinition = New ExportDefinition(id)
                myExportDefinition.Caption = ConversionHelper.ToString(rs("Caption"))
                myExportDefinition.DataSourceName = ConversionHelper.ToString(rs("DataSourceName"))
                myExportDefinition.FileName = ConversionHelper.ToString(rs("FileName"))
                myExportDefinition.HasHeader = ConversionHelper.ToBoolean(rs("HasHeader"))
                myExportDefinition.Separator = ConversionHelper.ToString(rs("Separator"))
                myExportDefinition.Dezimaltrennzeichen = ConversionHelper.ToString(rs("Dezimaltrennzeichen"))
                myExportDefinition.Textbegrenzung = ConversionHelper.ToString(rs("Textbegrenzung"))
                myExportDefinition.Ansprechpartner = ConversionHelper.ToString(rs("Ansprechpartner"))
                myExportDefinition.EMailversand = ConversionHelper.ToBoolean(rs("EMailversand"))
                myExportDefinition.EMailText = ConversionHelper.ToString(rs("EMailText"))
                myExportDefinition.EMailKonfig = ConversionHelper.ToString(rs("EMailKonfig"))

            End If
        End Using

        Return myExportDefinition
    End Function


    Private Shared Sub deepload(ByVal man As Mandant, ByVal expDef As ExportDefinition)

        Dim sSql As New StringBuilder
        Dim myField As ExportDefinitionField = Nothing

        If expDef Is Nothing Then Exit Sub

        ' Sorting by PositionIndex makes list order follow position, so stored rows with indexes
        ' 2, 0, 1 are added as 0, 1, 2.
        sSql.AppendFormat("SELECT * FROM {0} WHERE Mandant = {1} AND ExportDefinitionId = {2} ORDER BY PositionIndex", _tableExportDefinitionFields, man.Id, expDef.GetExportDefinitionId)

        Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sSql.ToString)
            Do While rs.Read()
                myField = New ExportDefinitionField
                myField.Caption = ConversionHelper.ToString(rs("Caption"))
                ' CType does not check enum membership, so a stored number outside DataTypeEnum is
                ' kept as is.
                myField.Datatype = CType(ConversionHelper.ToInt16(rs("Datatype")), DataTypeEnum)
                myField.FieldName = ConversionHelper.ToString(rs("FieldName"))
                myField.Format = ConversionHelper.ToString(rs("Format"))
                myField.PositionIndex = ConversionHelper.ToInt16(rs("PositionIndex"))
                ' Rows are appended to Fields without clearing it first.
                expDef.Fields.Add(myField)
            Loop

        End Using

    End Sub

End Class
