' Builds SQL Server statements that store and read reference rows for one Versandeinheit of a
' document position, with weights, dimensions and layer counts, in one of three tables chosen by
' the save mode. SaveCommand assembles an IF NOT EXISTS insert-else-update batch from
' getTableName, the key predicate of getClause and two column templates. mdePosRefPalFillCommand
' then adds the matching parameters from the same MdePositionRefPal. Besides the fixed columns,
' each entry of UserProperties becomes an extra column in both templates and an extra typed
' parameter, so all three walk that collection. MdeBelPosRefPalettenSelect returns a plain SELECT
' string for all rows of one reference position.
Option Explicit On
Option Strict On

Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools

''' <summary>
''' Holds only Shared members and keeps no state; each call builds its SQL from the arguments it
''' receives.
''' </summary>
Public Class SqlMdeBelegPositionReferenzPal

#Region "Member"
    ''' <summary>
    ''' STANDARD maps to the working table and ARCHIVE to the archive table; any other enum value
    ''' selects the history table.
    ''' </summary>
    Friend Shared Function getTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD Then
            Return "abaMdeBelegePositionenReferenzPal"
        ElseIf saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Return "abaMdeArchivBelPosRefPal"
        Else
            Return "abaMdeHistorieBelPosRefPal"
        End If
    End Function

    ''' <summary>
    ''' Returns the WHERE predicate for one row by its full key, ending with MdeBelPosPalID, with
    ''' the values written into the text. MachineID is passed through SqlStrings.ToSqlString, while
    ''' numeric IDs are formatted directly. For example, Mandant 1, SessionID 5 and MdeBelPosPalID 3
    ''' yield " (Mandant=1) AND (MachineID=…) AND (SessionID=5) … AND (MdeBelPosPalID=3)".
    ''' </summary>
    Public Shared Function getClause( _
    ByVal man As Mandant, _
    ByVal mdePosRefPal As MdePositionRefPal, _
    ByVal saveMode As MdeEnum.MDE_SAVE_MODE) _
    As System.Text.StringBuilder

        Dim clause As New System.Text.StringBuilder
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", SqlStrings.ToSqlString(mdePosRefPal.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRefPal.sessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRefPal.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRefPal.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRefPal.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRefPal.ReferenzBelPosStId)
        clause.AppendFormat(" AND (MdeBelPosPalID={0})", mdePosRefPal.MdeBelPosPalID)
        ' Archive rows are keyed by their change number as well, so two archived versions of one
        ' position are matched separately.
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRefPal.AenderungsNummer)
        End If
        Return clause
    End Function


    ' Unterscheidung zwischen Update und Select für unsere L4-Pseudo-Methode
    Public Shared Function getClauseMdePosRefPalCollis( _
      ByVal man As Mandant, _
      ByVal mdePosRefPal As MdePositionRefPal, _
      ByVal saveMode As MdeEnum.MDE_SAVE_MODE) _
      As System.Text.StringBuilder

        ' Builds the same predicate as getClause term for term, including the archive-only
        ' AenderungsNr condition.
        Dim clause As New System.Text.StringBuilder
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", SqlStrings.ToSqlString(mdePosRefPal.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRefPal.sessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRefPal.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRefPal.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRefPal.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRefPal.ReferenzBelPosStId)
        clause.AppendFormat(" AND (MdeBelPosPalID={0})", mdePosRefPal.MdeBelPosPalID)
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRefPal.AenderungsNummer)
        End If
        Return clause
    End Function


    Private Shared Function mdePosRefPalUpdateTemplate(ByVal mdePosRefPal As MdePositionRefPal, _
                                                  ByVal saveMode As MdeEnum.MDE_SAVE_MODE _
                                                 ) As String
        Dim update As New System.Text.StringBuilder
        update.Append(" Mandant = @Mandant")
        update.Append(", MachineID = @MachineID")
        update.Append(", SessionId = @sessionId")
        update.Append(", MdeBelID = @MdeBelID")
        update.Append(", MdeBelPosID = @MdeBelPosID")
        update.Append(", MdeBelPosPalID = @MdeBelPosPalID")
        update.Append(", ReferenzBelPosID = @ReferenzBelPosID")
        update.Append(", ReferenzBelPosStID = @ReferenzBelPosStID")
        update.Append(", Versandeinheit = @Versandeinheit")
        update.Append(", Belegjahr = @Belegjahr")
        update.Append(", StID = @StID")
        update.Append(", ReferenzStID = @ReferenzStID")
        update.Append(", Menge = @Menge")
        update.Append(", MengeBasis = @MengeBasis")
        update.Append(", Bruttogewicht = @Bruttogewicht")
        update.Append(", Nettogewicht = @Nettogewicht")
        update.Append(", Taragewicht = @Taragewicht")
        update.Append(", Laenge = @Laenge")
        update.Append(", Breite = @Breite")
        update.Append(", Hoehe = @Hoehe")
        update.Append(", AnzahlLagen = @AnzahlLagen")
        update.Append(", AnzahlIEKartonProLage = @AnzahlIEKartonProLage")
        update.Append(", GescanntMitVersandeinheit = @GescanntMitVersandeinheit")
        update.Append(", GescanntMitBelegJahr = @GescanntMitBelegJahr")
        update.Append(", MdeFehler = @MdeFehler")
        update.Append(", MdeWarnungen = @MdeWarnungen")
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            update.Append(", AenderungsNr = @AenderungsNr")
        End If

        ' User-defined fields follow the fixed columns, each as one pair that uses its Name for
        ' both column and parameter. A field named X gives ", X = @X", so every Name has to be a
        ' column of the target table.
        For Each field As UserDefinedField In mdePosRefPal.UserProperties
            update.AppendFormat(", {0} = @{0}", field.Name)
        Next

        Return update.ToString
    End Function

    Private Shared Function mdePosRefPalInsertTemplate(ByVal mdePosRefPal As MdePositionRefPal, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim insert As New System.Text.StringBuilder
        insert.Append(" {0}Mandant")
        insert.Append(", {0}MachineID")
        insert.Append(", {0}SessionID")
        insert.Append(", {0}MdeBelID")
        insert.Append(", {0}MdeBelPosID")
        insert.Append(", {0}MdeBelPosPalID")
        insert.Append(", {0}ReferenzBelPosID")
        insert.Append(", {0}ReferenzBelPosStID")
        insert.Append(", {0}Versandeinheit")
        insert.Append(", {0}Belegjahr")
        insert.Append(", {0}StID")
        insert.Append(", {0}ReferenzStID")
        insert.Append(", {0}Menge")
        insert.Append(", {0}MengeBasis")
        insert.Append(", {0}Bruttogewicht")
        insert.Append(", {0}Nettogewicht")
        insert.Append(", {0}Taragewicht")
        insert.Append(", {0}Laenge")
        insert.Append(", {0}Breite")
        insert.Append(", {0}Hoehe")
        insert.Append(", {0}AnzahlLagen")
        insert.Append(", {0}AnzahlIEKartonProLage")
        insert.Append(", {0}GescanntMitVersandeinheit")
        insert.Append(", {0}GescanntMitBelegJahr")
        insert.Append(", {0}MdeFehler")
        insert.Append(", {0}MdeWarnungen")
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            insert.Append(", {0}AenderungsNr")
        End If

        ' Each field name is appended after a literal {0}, so it also gets the "" or "@" prefix
        ' later. X becomes ", X" in the column list and ", @X" in VALUES, in the same order as in
        ' the update template.
        For Each field As UserDefinedField In mdePosRefPal.UserProperties
            insert.Append(", {0}")
            insert.Append(field.Name)
        Next
        Return insert.ToString
    End Function

    ''' <summary>
    ''' Adds one typed parameter for every name that either template references, plus the
    ''' user-defined fields. The values are read from the same object the templates were built from.
    ''' </summary>
    Private Shared Sub mdePosRefPalFillCommand( _
        ByVal man As Mandant, _
        ByVal mdePosRefPal As MdePositionRefPal, _
        ByVal saveMode As MdeEnum.MDE_SAVE_MODE, _
        ByVal command As IGenericCommand)

        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("MachineID", GetType(String), mdePosRefPal.MachineID)
        command.AppendInParameter("SessionID", GetType(Int32), mdePosRefPal.sessionId)
        command.AppendInParameter("MdeBelID", GetType(Long), mdePosRefPal.MdeBelID)
        command.AppendInParameter("MdeBelPosID", GetType(Int32), mdePosRefPal.MdeBelPosId)
        command.AppendInParameter("MdeBelPosPalID", GetType(Int32), mdePosRefPal.MdeBelPosPalID)
        command.AppendInParameter("ReferenzBelPosID", GetType(Int32), mdePosRefPal.ReferenzBelPosId)
        command.AppendInParameter("ReferenzBelPosStID", GetType(Int32), mdePosRefPal.ReferenzBelPosStId)
        ' An empty or Nothing Versandeinheit is stored as 0. Otherwise the string value itself is
        ' passed as a parameter declared Int64.
        If String.IsNullOrEmpty(mdePosRefPal.Versandeinheit) Or mdePosRefPal.Versandeinheit Is Nothing Then
            command.AppendInParameter("Versandeinheit", GetType(Int64), 0)
        Else
            command.AppendInParameter("Versandeinheit", GetType(Int64), mdePosRefPal.Versandeinheit)
        End If
        command.AppendInParameter("Belegjahr", GetType(Int16), mdePosRefPal.Belegjahr)
        command.AppendInParameter("StID", GetType(Int32), mdePosRefPal.StID)
        command.AppendInParameter("ReferenzStID", GetType(Int32), mdePosRefPal.ReferenzStID)
        command.AppendInParameter("Menge", GetType(Decimal), mdePosRefPal.Menge)
        command.AppendInParameter("MengeBasis", GetType(Decimal), mdePosRefPal.MengeBasis)
        command.AppendInParameter("Bruttogewicht", GetType(Decimal), mdePosRefPal.Bruttogewicht)
        command.AppendInParameter("Nettogewicht", GetType(Decimal), mdePosRefPal.Nettogewicht)
        command.AppendInParameter("Taragewicht", GetType(Decimal), mdePosRefPal.Taragewicht)
        command.AppendInParameter("Laenge", GetType(Decimal), mdePosRefPal.Laenge)
        command.AppendInParameter("Breite", GetType(Decimal), mdePosRefPal.Breite)
        command.AppendInParameter("Hoehe", GetType(Decimal), mdePosRefPal.Hoehe)
        command.AppendInParameter("AnzahlLagen", GetType(Int32), mdePosRefPal.AnzahlLagen)
        command.AppendInParameter("AnzahlIEKartonProLage", GetType(Int32), mdePosRefPal.AnzahlIEKartonProLage)
        ' Unlike Versandeinheit, an empty or Nothing GescanntMitVersandeinheit is stored as NULL,
        ' not as 0.
        If String.IsNullOrEmpty(mdePosRefPal.GescanntMitVersandeinheit) Or mdePosRefPal.GescanntMitVersandeinheit Is Nothing Then
            command.AppendInParameter("GescanntMitVersandeinheit", GetType(Int64), DBNull.Value)
        Else
            command.AppendInParameter("GescanntMitVersandeinheit", GetType(Int64), mdePosRefPal.GescanntMitVersandeinheit)
        End If
        command.AppendInParameter("GescanntMitBelegJahr", GetType(Int16), mdePosRefPal.GescanntMitBelegJahr)
        ' Fehler and Warnungen are read here by passing vbCrLf.
        command.AppendInParameter("MdeFehler", GetType(String), mdePosRefPal.Fehler(vbCrLf))
        command.AppendInParameter("MdeWarnungen", GetType(String), mdePosRefPal.Warnungen(vbCrLf))
        ' Added only in archive mode, mirroring the AenderungsNr column in both templates and in
        ' the key predicate.
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            command.AppendInParameter("AenderungsNr", GetType(Int32), mdePosRefPal.AenderungsNummer)
        End If
        command.AppendInParameter("RowGuid", GetType(String), mdePosRefPal.RowGuid)

        ' Adds one parameter per user-defined field, named like its column and typed by field.Typ.
        ' Zahl and LogischerWert become Int16, IdNr Int32, Dezimalzahl Decimal, Datum Date and
        ' Text String. For these types a Nothing or DBNull value is sent as DBNull, and other
        ' values go through ConversionHelper.
        For Each field As UserDefinedField In mdePosRefPal.UserProperties
            Select Case field.Typ
                Case UserDefinedFieldType.Zahl, UserDefinedFieldType.LogischerWert
                    If field.Value Is DBNull.Value Or field.Value Is Nothing Then
                        command.AppendInParameter(field.Name, GetType(Int16), DBNull.Value)
                    Else
                        command.AppendInParameter(field.Name, GetType(Int16), Renlarex.Core.Tools.ConversionHelper.ToInt16(field.Value))
                    End If
                Case UserDefinedFieldType.IdNr
                    If field.Value Is DBNull.Value Or field.Value Is Nothing Then
                        command.AppendInParameter(field.Name, GetType(Int16), DBNull.Value)
                    Else
                        command.AppendInParameter(field.Name, GetType(Int32), Renlarex.Core.Tools.ConversionHelper.ToInt32(field.Value))
                    End If
                Case UserDefinedFieldType.Dezimalzahl
                    If field.Value Is DBNull.Value Or field.Value Is Nothing Then
                        command.AppendInParameter(field.Name, GetType(Decimal), DBNull.Value)
                    Else
                        command.AppendInParameter(field.Name, GetType(Decimal), Renlarex.Core.Tools.ConversionHelper.ToDecimal(field.Value))
                    End If
                Case UserDefinedFieldType.Datum
                    ' Datum uses DateTimeHelper.IsValidDate instead of a null test, so any value
                    ' it rejects, Nothing included, is written as NULL.
                    If Not DateTimeHelper.IsValidDate(field.Value) Then
                        command.AppendInParameter(field.Name, GetType(Date), DBNull.Value)
                    Else
                        command.AppendInParameter(field.Name, GetType(Date), Renlarex.Core.Tools.ConversionHelper.ToDateTime(field.Value))
                    End If
                Case UserDefinedFieldType.Text
                    If field.Value Is DBNull.Value Or field.Value Is Nothing Then
                        command.AppendInParameter(field.Name, GetType(String), DBNull.Value)
                    Else
                        command.AppendInParameter(field.Name, GetType(String), Renlarex.Core.Tools.ConversionHelper.ToString(field.Value))
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Returns the command without running it. The batch inserts the row when no row matches the
    ''' key and otherwise updates it, so repeated saves of one object keep a single row.
    ''' </summary>
    Public Shared Function SaveCommand(ByVal man As Mandant, ByVal mdePosRefPal As MdePositionRefPal, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
        Dim sql As New System.Text.StringBuilder
        Dim clause As New System.Text.StringBuilder

        ' The same clause text serves the EXISTS test and the UPDATE WHERE, so both branches look
        ' at the same row.
        clause = getClause(man, mdePosRefPal, saveMode)

        sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", getTableName(saveMode), clause.ToString)
        sql.Append(" BEGIN ")
        sql.AppendFormat(" INSERT INTO {0} ( ", getTableName(saveMode))
        ' Both lists come from one template formatted with "" and with "@", so column names and
        ' parameter names stay paired, user-defined fields included.
        sql.Append((String.Format(mdePosRefPalInsertTemplate(mdePosRefPal, saveMode), "")))
        sql.Append(") VALUES (")
        sql.Append((String.Format(mdePosRefPalInsertTemplate(mdePosRefPal, saveMode), "@")))
        sql.Append(")")
        sql.Append(" END ")
        sql.Append(" ELSE ")
        sql.Append(" BEGIN ")
        sql.AppendFormat(" UPDATE {0} SET  ", getTableName(saveMode))
        sql.Append(mdePosRefPalUpdateTemplate(mdePosRefPal, saveMode))
        sql.AppendFormat(" WHERE {0}", clause)
        sql.Append(" END ")

        ' The templates above and the parameters added next both iterate
        ' mdePosRefPal.UserProperties. That collection therefore has to stay the same between
        ' building the SQL and filling the command, or names and parameters drift apart.
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        mdePosRefPalFillCommand(man, mdePosRefPal, saveMode, command)
        Dim tbd As Boolean = False
        Return command
    End Function

    ''' <summary>
    ''' Returns SQL text, not a command. The filter for the parent MdePositionReferenz comes from
    ''' SqlMdeBelegPositionReferenz.getClauseMdePosRefPaletten.
    ''' </summary>
    Public Shared Function MdeBelPosRefPalettenSelect(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, _
                                                   ByVal saveMode As MdeEnum.MDE_SAVE_MODE, _
                                                   ByVal aenderungsNummer As Integer) As String
        Dim sql As New System.Text.StringBuilder
        Dim clause As New System.Text.StringBuilder

        clause = SqlMdeBelegPositionReferenz.getClauseMdePosRefPaletten(man, mdePosRef, saveMode)

        ' READUNCOMMITTED reads without shared locks, so uncommitted rows of other transactions
        ' can appear; the rows come back ordered by MdeBelPosPalID.
        sql.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", getTableName(saveMode), clause.ToString)
        sql.Append(" ORDER BY MdeBelPosPalID")

        Return sql.ToString()
    End Function

#End Region

End Class
