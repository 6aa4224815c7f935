' Builds the SQL for reading and saving the property rows (Eigenschaft and Wert pairs) of one MDE
' document position, in one of three tables chosen by the save mode. The row key comes from
' SqlMdeBelegPosition.getClauseMdePos, and getClause narrows it to one property.
' EigenschaftenSelect returns plain SELECT text, while SaveCommand returns a parameterized command
' that inserts the row when the key finds nothing and updates it otherwise. insertTemplate,
' updateTemplate and fillCommand must agree on column and parameter names, including the
' AenderungsNr column that only archive mode uses.
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Info
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports System.Text

Public Class SqlMdeBelegPositionEigenschaften
    ''' <summary>
    ''' Standard mode maps to the live table and archive mode to the archive table; any other mode
    ''' value falls through to the history table.
    ''' </summary>
    Friend Shared Function getTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD) Then
            Return "abaMdeBelegePositionenEigenschaften"
        ElseIf (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            Return "abaMdeArchivBelPosEigenschaften"
        Else
            Return "abaMdeHistorieBelPosEigenschaften"
        End If
    End Function

    ''' <summary>
    ''' Returns the position key filter from SqlMdeBelegPosition.getClauseMdePos without change,
    ''' passing on the same saveMode that getTableName receives.
    ''' </summary>
    Public Shared Function getClauseAll(ByVal man As Mandant, ByVal mdePos As MdeBelegPosition, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
        Return SqlMdeBelegPosition.getClauseMdePos(man, mdePos, saveMode)
    End Function

    ''' <summary>
    ''' Appends a property-name condition to the builder returned by getClauseAll, so only one
    ''' property row of the position matches. The name is embedded as text rather than sent as a
    ''' parameter, so it goes through SqlStrings.ToSqlString.
    ''' </summary>
    Public Shared Function getClause(ByVal man As Mandant, ByVal mdePos As MdeBelegPosition, ByVal eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
        Dim clause As StringBuilder = getClauseAll(man, mdePos, saveMode)
        clause.AppendFormat(" AND (Eigenschaft={0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(eigenschaft.Eigenschaft))
        Return clause
    End Function

    ''' <summary>
    ''' Reads all property rows of the position with a READUNCOMMITTED table hint, so rows written
    ''' by transactions that are still open can be returned. Only the SQL text is returned; the
    ''' caller runs it.
    ''' </summary>
    Public Shared Function EigenschaftenSelect(ByVal man As Mandant, ByVal mdePos As MdeBelegPosition, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As String
        Dim sql As New StringBuilder()
        Dim clause As New StringBuilder()

        clause = getClauseAll(man, mdePos, saveMode)

        'Liefert nur aktuelle Eigenschaften, keine Aktualisierung durch Plugin-Replace
        sql.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", getTableName(saveMode), clause.ToString())

        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Builds one batch that checks for the property row and then inserts or updates it. The key
    ''' values sit as literals in the clause, while the stored values are parameters added by
    ''' fillCommand.
    ''' </summary>
    Public Shared Function SaveCommand(ByVal man As Mandant, ByVal mdePos As MdeBelegPosition, ByVal eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
        Dim sql As New StringBuilder()
        Dim clause As New StringBuilder()

        clause = getClause(man, mdePos, eigenschaft, saveMode)

        'IF EXISTS wird nicht immer mit Archiv AenderungsNr von Header gefüllt ausgeführt, daher Umweg mit IF NOT EXISTS stattdessen...
        '(Guid macht für die meisten Eigenschaften, welche bei jeder Änderung gelöscht/inseriert werden, keinen Sinn, Archiv-PK ist aber auch nicht eindeutig über mehrere Iterationen bei Negativrückmeldungen)
        sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", getTableName(saveMode), clause.ToString())
        sql.Append(" BEGIN ")
        sql.AppendFormat(" INSERT INTO {0} ( ", getTableName(saveMode))
        ' The insert template is formatted twice, once with an empty prefix for the column list
        ' and once with @ for the value list, so both lists keep one order; for example "
        ' {0}Mandant, {0}MachineID" becomes " Mandant, MachineID" and " @Mandant, @MachineID".
        sql.Append(String.Format(insertTemplate(mdePos, eigenschaft, saveMode), ""))
        sql.Append(") VALUES (")
        sql.Append(String.Format(insertTemplate(mdePos, eigenschaft, saveMode), "@"))
        sql.Append(")")
        sql.Append(" END ")
        sql.Append(" ELSE ")
        sql.Append(" BEGIN ")
        sql.AppendFormat(" UPDATE {0} SET  ", getTableName(saveMode), clause.ToString())
        sql.Append(updateTemplate(mdePos, eigenschaft, saveMode))
        ' The update uses the same clause as the existence check, so it changes the rows that the
        ' check found.
        sql.AppendFormat(" WHERE {0}", clause.ToString())
        sql.Append(" END ")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString(), True)

        fillCommand(man, mdePos, eigenschaft, saveMode, command)

        'Ist vorerst immer False!, erst bei aktivierter WITHANNOTATION-Unterstützung durch abaMdeBelegePositionen PK Clause 
        Dim bWithAnnotations As Boolean = False

        Return command
    End Function

    ''' <summary>
    ''' Column list with a {0} prefix placeholder that SaveCommand fills through String.Format.
    ''' AenderungsNr appears only in archive mode, and RowGuid appears only when both RowGuid and
    ''' RowGuid2 carry a value.
    ''' </summary>
    Private Shared Function insertTemplate(ByVal mdePos As MdeBelegPosition, ByVal eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        'Int-Params
        Dim c As New StringBuilder()

        c.Append(" {0}Mandant")
        c.Append(", {0}MachineID")
        c.Append(", {0}SessionID")
        c.Append(", {0}MdeBelID")
        c.Append(", {0}MdeBelPosID")

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            c.Append(", {0}AenderungsNr")
        End If
        c.Append(", {0}Eigenschaft")
        c.Append(", {0}Wert")

        If Not String.IsNullOrEmpty(eigenschaft.RowGuid) And Not Guid.Equals(Guid.Empty, eigenschaft.RowGuid2) Then
            c.Append(", {0}RowGuid")
        End If

        Return c.ToString()

    End Function

    ''' <summary>
    ''' SET list for the update branch. It writes the key columns back with the values they were
    ''' matched on and leaves RowGuid untouched, so an existing row keeps its guid.
    ''' </summary>
    Private Shared Function updateTemplate(ByVal mdePos As MdeBelegPosition, ByVal eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        'Int-Params
        Dim c As StringBuilder = New StringBuilder()

        c.Append(" Mandant = @Mandant")
        c.Append(", MachineID = @MachineID")
        c.Append(", SessionID = @SessionID")
        c.Append(", MdeBelID = @MdeBelID")
        c.Append(", MdeBelPosID = @MdeBelPosID")

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            c.Append(", AenderungsNr = @AenderungsNr")
        End If
        c.Append(", Eigenschaft = @Eigenschaft")
        c.Append(", Wert = @Wert")
        Return c.ToString()

    End Function

    ''' <summary>
    ''' Supplies values for the @ names in both templates; AenderungsNr is added only in archive
    ''' mode, as it is in the templates.
    ''' </summary>
    Private Shared Sub fillCommand(ByVal man As Mandant, ByVal mdePos As MdeBelegPosition, ByVal eigenschaft As MdeObjektEigenschaft, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("MachineID", GetType(String), mdePos.MachineID)
        command.AppendInParameter("SessionID", GetType(Integer), mdePos.SessionId)
        command.AppendInParameter("MdeBelID", GetType(Long), mdePos.MdeBelID)
        command.AppendInParameter("MdeBelPosID", GetType(Integer), mdePos.MdeBelPosId)

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            command.AppendInParameter("AenderungsNr", GetType(Integer), mdePos.AenderungsNummer)
        End If
        command.AppendInParameter("Eigenschaft", GetType(String), eigenschaft.Eigenschaft)
        ' A null or empty Wert is stored as NULL instead of an empty string.
        If IsNullOrEmpty(eigenschaft.Wert) Then
            command.AppendInParameter("Wert", GetType(String), DBNull.Value)
        Else
            command.AppendInParameter("Wert", GetType(String), eigenschaft.Wert)
        End If
        command.AppendInParameter("RowGuid", GetType(String), eigenschaft.RowGuid)

    End Sub

End Class
