' Builds and runs the SQL behind the MDE document tables. It saves online-production links, reads
' the Sollbeleg positions behind a reservation, adjusts processed quantities, deactivates the
' Sollbelege of a production order, and finds or flags unprocessed Zielbelege. The Sollbeleg
' routines choose between the live tables (abaMdeBelege, abaMdeBelegePositionen,
' abaMdeBelegePositionenReferenz) and their history counterparts through a useMdeHistorie flag.
' Some statements use named parameters, while others embed values as literals through
' SqlStrings.ToSqlString or plain formatting. Reader functions return the reader from
' ExecuteReader for the caller to consume and close. Update routines run their statements one
' after another on the mandant's main connection.
Imports System
Imports System.Text
Imports belnetor.Mde
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine


Public Class SqlMde

#Region "Online-Produktion Sql-Builder"

#Region "Save-Command"

       ''' <summary>
       ''' Returns the command without running it, so the caller decides when to execute it.
       ''' Building it may assign opItem.ID as a side effect. The insert is guarded: an ID that
       ''' already exists for the mandant leaves the table unchanged, so an existing row is never
       ''' updated through this path.
       ''' </summary>
       Public Shared Function MdeOnlineProduktionItemSaveCommand(man As Mandant, ByVal opItem As MdeOnlineProduktionItem) As IGenericCommand
           Const VERBOSE As Boolean = False
           Const TAB As Char = ControlChars.Tab
           Const NL As String = vbNewLine & vbTab

           Dim sqlText As String

           ' Insert
           '   Insert .. Where Not Exists (Select ..)
           Dim sbInsert As New StringBuilder
           ' @Mandant and @ID are supplied by mdeOnlineProduktionItemFillCommand together with the
           ' insert values.
           Dim whereClause As String = "Mandant = @Mandant AND ID = @ID"

           sbInsert.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", "abaMdeOnlineProduktionPos", whereClause)
           sbInsert.Append(" BEGIN ")
           sbInsert.AppendFormat(" INSERT INTO {0} ( ", "abaMdeOnlineProduktionPos")
           ' The column list and the value list come from the same template, so columns and
           ' parameters always line up in the same order.
           sbInsert.Append(mdeOnlineProduktionItemSqlInsertCommandFields)
           sbInsert.Append(") VALUES (")
           sbInsert.Append(mdeOnlineProduktionItemSqlInsertCommandValues)
           sbInsert.Append(")")
           sbInsert.Append(" END ")

           sqlText = sbInsert.ToString

           Dim command As IGenericCommand
           command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlText, True)
           ' Filling has to happen before the command runs, because it may first draw a new ID and
           ' write it back into opItem.
           mdeOnlineProduktionItemFillCommand(man, opItem, command)

           Return command
       End Function

       '----------------------------------------------
       ' Insert
       '----------------------------------------------

       Private Shared Function mdeOnlineProduktionItemSqlInsertCommandFields() As String
           Return String.Format(mdeOnlineProduktionItemSqlInsertCommandTemplate, "")
       End Function

       Private Shared Function mdeOnlineProduktionItemSqlInsertCommandValues() As String
           Return String.Format(mdeOnlineProduktionItemSqlInsertCommandTemplate, "@")
       End Function

       Private Shared Function mdeOnlineProduktionItemSqlInsertCommandTemplate() As String
           Dim sb As New StringBuilder
           sb.Append("{0}Mandant")
           sb.Append(", {0}ID")
           sb.Append(", {0}BelID")
           sb.Append(", {0}BelPosID")
           sb.Append(", {0}BelPosStID")
           sb.Append(", {0}FaBelID")
           sb.Append(", {0}RueckmeldungID")

           Return sb.ToString
       End Function


       ''' <summary>
       ''' Parameter names match the template's columns without the "@", and their types are set
       ''' explicitly (Short for Mandant, Integer for the rest).
       ''' </summary>
       Private Shared Sub mdeOnlineProduktionItemFillCommand(man As Mandant, opItem As MdeOnlineProduktionItem, command As IGenericCommand)
           ' An ID of zero or less counts as unsaved and is replaced by a number from
           ' GetBelnetorTan, keyed on the table name. The new value stays on opItem, so the caller
           ' sees it after the command is built.
           If (opItem.ID <= 0) Then
               opItem.ID = BasicFunctions.GetBelnetorTan(man, "abaMdeOnlineProduktionPos", 1)
           End If

           command.AppendInParameter("Mandant", GetType(Short), man.Id)
           command.AppendInParameter("ID", GetType(Integer), opItem.ID)
           ' There are three cases. With no BelPos, all three document keys are 0. With a BelPos
           ' but no BelPosSt, the document and position handles come from BelPos and BelPosStID is
           ' 0. With both set, all three come from BelPosSt. A BelPosSt without a BelPos is
           ' ignored.
           If (opItem.BelPos Is Nothing) Then
               command.AppendInParameter("BelID", GetType(Integer), 0) 
               command.AppendInParameter("BelPosID", GetType(Integer), 0) 
               command.AppendInParameter("BelPosStID", GetType(Integer), 0) 
           ElseIf (opItem.BelPosSt Is Nothing) Then
               command.AppendInParameter("BelID", GetType(Integer), opItem.BelPos.BelegHandle)
               command.AppendInParameter("BelPosID", GetType(Integer), opItem.BelPos.Handle) 
               command.AppendInParameter("BelPosStID", GetType(Integer), 0) 
           Else
               command.AppendInParameter("BelID", GetType(Integer), opItem.BelPosSt.BelegHandle)
               command.AppendInParameter("BelPosID", GetType(Integer), opItem.BelPosSt.PositionsHandle) 
               command.AppendInParameter("BelPosStID", GetType(Integer), opItem.BelPosSt.Handle)  
           End If
           ' Rueckmeldung is dereferenced without a check, so opItem.Rueckmeldung must be set
           ' before a save command is built.
           command.AppendInParameter("FaBelID", GetType(Integer), opItem.Rueckmeldung.BelegHandle)
           command.AppendInParameter("RueckmeldungID", GetType(Integer), opItem.Rueckmeldung.RueckmeldungsHandle)
       End Sub

#End Region

#End Region

#Region "Verursacher in Sollbelege-Popup"

       ''' <summary>
       ''' Lists the Sollbeleg positions of one production order, MDE document type and article
       ''' number, read from either the live or the history tables. One MDE document can optionally
       ''' be left out. All values are embedded as SQL literals, and strings are quoted through
       ''' SqlStrings.ToSqlString.
       ''' </summary>
       Friend Shared Function ReservierungVerursacherSollbelegPositionenReader(man As Mandant, mdeBelegKz As String,
                                                                               faBelID As Integer, artikelnummer As String,
                                                                               useMdeHistorie As Boolean, excludeMdebeleg As MdeBeleg) As IGenericReader
           Const VERBOSE As Boolean = False
           Const TAB As Char = ControlChars.Tab
           Const NL As String = vbNewLine & vbTab

           Dim sqlClause As New StringBuilder
           sqlClause.AppendFormat("mb.Mandant = {0} AND mb.FaBelID = {1} AND mb.MdeBelegkennzeichen = {2}",
                                  man.Id, faBelID, SqlStrings.ToSqlString(mdeBelegKz))
           ' Flags are stored as -1 for true, matching the VB value of True.
           sqlClause.Append(" AND mb.IstSollBeleg = -1")
           sqlClause.AppendFormat(" AND mbp.Artikelnummer = {0}", SqlStrings.ToSqlString(artikelnummer))

           ' The ISNULL wrappers turn NULL key columns into '' or 0, so those rows compare as
           ' false instead of unknown and are not lost to NOT. With MachineID "M1", SessionId 5
           ' and MdeBelID 7, only that one document drops out.
           If (Not excludeMdebeleg Is Nothing) Then
               sqlClause.Append(" AND NOT (")
               sqlClause.AppendFormat(" ISNULL(mb.MachineID, '') = {0}", SqlStrings.ToSqlString(excludeMdebeleg.MachineID))
               sqlClause.AppendFormat(" AND ISNULL(mb.SessionId, 0) = {0}", excludeMdebeleg.SessionId)
               sqlClause.AppendFormat(" AND ISNULL(mb.MdeBelID, 0) = {0}", excludeMdebeleg.MdeBelID)
               sqlClause.Append(")")
           End If

           Dim sqltext As New StringBuilder()
           Dim command As IGenericCommand
           Dim reader As IGenericReader
           sqltext.Append("SELECT")
           ' A constant column that tells the caller which table set the row came from.
           If (useMdeHistorie) Then
               sqltext.Append(" -1 AS IstHistorie")
           Else
               sqltext.Append(" 0 AS IstHistorie")
           End If
           sqltext.Append(" , mb.MachineID, mb.SessionID, mb.MdeBelID")
           sqltext.Append(" , mb.Belegdatum, mb.IstBearbeitet, mb.InBearbeitung, mb.IstVerarbeitet")

           ' Reference columns come from a LEFT JOIN, so positions without reference rows still
           ' appear with NULL Ref values. A position with several reference rows appears once per
           ' reference.
           sqltext.Append(" , mbp.MdeBelPosID, mbpr.ReferenzBelPosID, mbpr.ReferenzBelPosStID")

           sqltext.Append(" , mbp.PosIndex, mbp.Artikelnummer, mbp.MengeArt")
           sqltext.Append(" , mbp.Menge, mbp.MengeBasis, mbp.MengeVerarbeitet")
           sqltext.Append(" , mbpr.Menge AS MengeRef, mbpr.MengeBasis AS MengeBasisRef, mbpr.MengeVerarbeitet AS MengeVerarbeitetRef")
           If (useMdeHistorie) Then
               sqltext.Append(" FROM abaMdeHistorieBelege mb WITH(ReadUncommitted)")
               sqltext.Append(" INNER JOIN abaMdeHistorieBelPos mbp WITH(ReadUncommitted)")
               sqltext.Append(" ON mbp.Mandant = mb.Mandant AND mbp.MachineID = mb.MachineID AND mbp.SessionID = mb.SessionID AND mbp.MdeBelID = mb.MdeBelID")
               sqltext.Append(" LEFT JOIN abaMdeHistorieBelPosRef mbpr WITH(ReadUncommitted)")
               sqltext.Append(" ON mbpr.Mandant = mbp.Mandant AND mbpr.MachineID = mbp.MachineID AND mbpr.SessionID = mbp.SessionID AND mbpr.MdeBelID = mbp.MdeBelID AND mbpr.MdeBelPosID = mbp.MdeBelPosID")
           Else
               sqltext.Append(" FROM abaMdeBelege mb WITH(ReadUncommitted)")
               sqltext.Append(" INNER JOIN abaMdeBelegePositionen mbp WITH(ReadUncommitted)")
               sqltext.Append(" ON mbp.Mandant = mb.Mandant AND mbp.MachineID = mb.MachineID AND mbp.SessionID = mb.SessionID AND mbp.MdeBelID = mb.MdeBelID")
               sqltext.Append(" LEFT JOIN abaMdeBelegePositionenReferenz mbpr WITH(ReadUncommitted)")
               sqltext.Append(" ON mbpr.Mandant = mbp.Mandant AND mbpr.MachineID = mbp.MachineID AND mbpr.SessionID = mbp.SessionID AND mbpr.MdeBelID = mbp.MdeBelID AND mbpr.MdeBelPosID = mbp.MdeBelPosID")
           End If
           sqltext.AppendFormat(" WHERE {0}", sqlClause)
           ' IstHistorie is constant within one result, so the effective order is newest
           ' Belegdatum first, then PosIndex.
           sqltext.Append(" ORDER BY IstHistorie DESC, mb.Belegdatum DESC, mbp.PosIndex")
           command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqltext.ToString, True)
           reader = command.ExecuteReader

           Return reader
       End Function

       ''' <summary>
       ''' Starts from one source MDE position and finds the Sollbeleg position it was linked to.
       ''' The inner query t1 reads the source position with its Referenz* document key and its
       ''' SollbelegBelPosId. The outer query joins these to the target document, its position and
       ''' its reference row.
       ''' </summary>
       Friend Shared Function ReservierungVerursacherSollbelegPositionenReader(man As Mandant, rmSourceMdeBelId As Long,
                                                                               rmSourceMdeBelPosId As Integer,
                                                                               useMdeHistorie As Boolean, excludeMdebeleg As MdeBeleg) As IGenericReader
           Const VERBOSE As Boolean = False
           Const TAB As Char = ControlChars.Tab
           Const NL As String = vbNewLine & vbTab

           Dim sqlClause As New StringBuilder
           ' MachineID and SessionID are not filtered, so any document with this MdeBelId and
           ' position ID matches, whatever its MachineID or SessionID.
           sqlClause.AppendFormat("mb.Mandant = {0}", man.Id)
           sqlClause.AppendFormat(" AND mb.MdeBelId = {0}", rmSourceMdeBelId)
           sqlClause.AppendFormat(" AND mbp.MdeBelPosId = {0}", rmSourceMdeBelPosId)

           If (Not excludeMdebeleg Is Nothing) Then
               sqlClause.Append(" AND NOT (")
               sqlClause.AppendFormat(" ISNULL(mb.MachineID, '') = {0}", SqlStrings.ToSqlString(excludeMdebeleg.MachineID))
               sqlClause.AppendFormat(" AND ISNULL(mb.SessionId, 0) = {0}", excludeMdebeleg.SessionId)
               sqlClause.AppendFormat(" AND ISNULL(mb.MdeBelID, 0) = {0}", excludeMdebeleg.MdeBelID)
               sqlClause.Append(")")
           End If

           Dim sqltext As New StringBuilder()
           ' Apart from IstHistorie, every column is taken from the outer joins, so each row
           ' describes the target Sollbeleg position, not the source.
           sqltext.Append("SELECT t1.IstHistorie, mb.Mandant, mb.MachineID, mb.SessionID, mb.MdeBelID, mb.Belegdatum, mb.IstBearbeitet, mb.InBearbeitung, mb.IstVerarbeitet")
           sqltext.Append(" , mbp.MdeBelPosID")
           sqltext.Append(" , mbp.PosIndex, mbp.Artikelnummer, mbp.MengeArt, mbp.Menge, mbp.MengeBasis")
           sqltext.Append(" , mbp.MengeVerarbeitet")
           sqltext.Append(" , mbpr.ReferenzBelPosID, mbpr.ReferenzBelPosStID")
           sqltext.Append(" , mbpr.Menge AS MengeRef, mbpr.MengeBasis AS MengeBasisRef")
           sqltext.Append(" , mbpr.MengeVerarbeitet AS MengeVerarbeitetRef")
           sqltext.Append(" FROM")
           sqltext.Append(" ( ")
           ' Quell-Beleg für Link mit Zielbeleg
           sqltext.Append("SELECT")
           If useMdeHistorie Then
               sqltext.Append(" -1 AS IstHistorie")
           Else
               sqltext.Append(" 0 AS IstHistorie")
           End If
           sqltext.Append(" , mb.Mandant, mb.MachineID, mb.SessionID, mb.MdeBelID")
           sqltext.Append(" , mb.ReferenzMachineID, mb.ReferenzSessionID, mb.ReferenzMdeBelID")
           sqltext.Append(" , mb.Belegdatum, mb.IstBearbeitet, mb.InBearbeitung, mb.IstVerarbeitet")
           sqltext.Append(" , mbp.MdeBelPosID, mbp.SollbelegBelPosId")
           sqltext.Append(" , mbpr.ReferenzBelPosID, mbpr.ReferenzBelPosStID")
           If (useMdeHistorie) Then
               sqltext.Append(" FROM abaMdeHistorieBelege mb WITH(ReadUncommitted)")
               sqltext.Append(" INNER JOIN abaMdeHistorieBelPos mbp WITH(ReadUncommitted)")
               sqltext.Append(" ON mbp.Mandant = mb.Mandant AND mbp.MachineID = mb.MachineID AND mbp.SessionID = mb.SessionID AND mbp.MdeBelID = mb.MdeBelID")
               sqltext.Append(" LEFT JOIN abaMdeHistorieBelPosRef mbpr WITH(ReadUncommitted)")
               sqltext.Append(" ON mbpr.Mandant = mbp.Mandant AND mbpr.MachineID = mbp.MachineID AND mbpr.SessionID = mbp.SessionID AND mbpr.MdeBelID = mbp.MdeBelID AND mbpr.MdeBelPosID = mbp.MdeBelPosID")
           Else
               sqltext.Append(" FROM abaMdeBelege mb WITH(ReadUncommitted)")
               sqltext.Append(" INNER JOIN abaMdeBelegePositionen mbp WITH(ReadUncommitted)")
               sqltext.Append(" ON mbp.Mandant = mb.Mandant AND mbp.MachineID = mb.MachineID AND mbp.SessionID = mb.SessionID AND mbp.MdeBelID = mb.MdeBelID")
               sqltext.Append(" LEFT JOIN abaMdeBelegePositionenReferenz mbpr WITH(ReadUncommitted)")
               sqltext.Append(" ON mbpr.Mandant = mbp.Mandant AND mbpr.MachineID = mbp.MachineID AND mbpr.SessionID = mbp.SessionID AND mbpr.MdeBelID = mbp.MdeBelID AND mbpr.MdeBelPosID = mbp.MdeBelPosID")
           End If
           sqltext.AppendFormat(" WHERE {0}", sqlClause)
           sqltext.Append(" ) AS t1")
           ' Los zum Ziel-Beleg (auch Historie)
           sqltext.Append(" LEFT JOIN abaMdeBelege mb WITH(ReadUncommitted)")
           sqltext.Append(" 	ON mb.Mandant = t1.Mandant AND mb.MachineID = t1.ReferenzMachineID AND mb.SessionID = t1.ReferenzSessionID AND mb.MdeBelID = t1.ReferenzMdeBelID")
           ' mbp is joined to mb with an INNER JOIN, so a source whose target document is not
           ' found produces no row, even though mb itself was LEFT JOINed.
           sqltext.Append(" INNER JOIN abaMdeBelegePositionen mbp WITH(ReadUncommitted)")
           sqltext.Append(" 	ON mbp.Mandant = mb.Mandant AND mbp.MachineID = mb.MachineID AND mbp.SessionID = mb.SessionID AND mbp.MdeBelID = mb.MdeBelID")
           sqltext.Append(" 	AND mbp.MdeBelPosID = t1.SollbelegBelPosId")
           ' Referenzdaten am Sollbeleg
           sqltext.Append(" LEFT JOIN abaMdeBelegePositionenReferenz mbpr WITH(ReadUncommitted)")
           sqltext.Append(" 	ON mbpr.Mandant = mbp.Mandant AND mbpr.MachineID = mbp.MachineID AND mbpr.SessionID = mbp.SessionID AND mbpr.MdeBelID = mbp.MdeBelID AND mbpr.MdeBelPosID = mbp.MdeBelPosID")
           ' The reference row must carry the same ReferenzBelPosID/ReferenzBelPosStID as the
           ' source. When the source has no reference row, these are NULL, nothing matches, and
           ' the Ref columns stay NULL.
           sqltext.Append(" 	AND mbpr.ReferenzBelPosID = t1.ReferenzBelPosID AND mbpr.ReferenzBelPosStID = t1.ReferenzBelPosStID")
           sqltext.Append(" ORDER BY t1.IstHistorie DESC, mb.Belegdatum DESC, mbp.PosIndex")
           Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqltext.ToString, True)
           Dim reader As IGenericReader = command.ExecuteReader()

           Return reader
       End Function

       ''' <summary>
       ''' For one MDE document, copies Menge into MengeVerarbeitet on positions, and then on
       ''' reference rows, wherever MengeVerarbeitet is still 0. With Menge 5, a row at 0 becomes 5,
       ''' while a row already at 2 stays at 2. Both tables carry the same key columns, so one
       ''' clause serves both statements.
       ''' </summary>
       Friend Shared Sub ReservierungVerursacherSollbelegUpdateMengeVerarbeitet0(man As Mandant, ByVal machineId As String, ByVal sessionId As Integer, ByVal mdeBelId As Long, useMdeHistorie As Boolean)
           Dim commandText As StringBuilder
           Dim command As IGenericCommand
           Dim sqlClause As New StringBuilder
           ' machineId is quoted through ToSqlString. The numeric keys are formatted directly into
           ' the text.
           sqlClause.AppendFormat("Mandant = {0} AND MachineID = {1} AND SessionID = {2} AND MdeBelID = {3}", man.Id, SqlStrings.ToSqlString(machineId), sessionId, mdeBelId)
           sqlClause.Append(" AND (MengeVerarbeitet = 0)")
           Const TAB As Char = ControlChars.Tab
           Const SEP As String = vbNewLine & vbTab
           commandText = New StringBuilder
           If (useMdeHistorie) Then
               commandText.Append("UPDATE abaMdeHistorieBelPos SET MengeVerarbeitet = Menge")
           Else
               commandText.Append("UPDATE abaMdeBelegePositionen SET MengeVerarbeitet = Menge")
           End If
           commandText.AppendFormat(" WHERE {0}", sqlClause)
           command = man.MainDevice.GenericConnection.CreateSqlStringCommand(commandText.ToString)
           command.ExecuteNonQuery()
           command = Nothing
           commandText = New StringBuilder
           If (useMdeHistorie) Then
               commandText.AppendFormat("UPDATE abaMdeHistorieBelPosRef SET MengeVerarbeitet = Menge")
           Else
               commandText.AppendFormat("UPDATE abaMdeBelegePositionenReferenz SET MengeVerarbeitet = Menge")
           End If
           commandText.AppendFormat(" WHERE {0}", sqlClause)
           command = man.MainDevice.GenericConnection.CreateSqlStringCommand(commandText.ToString)
           command.ExecuteNonQuery()
           command = Nothing
       End Sub

       ''' <summary>
       ''' Undoes part of a processing step for one position. It clears the document's flags,
       ''' subtracts diffMenge from the position's MengeVerarbeitet, and subtracts it from the
       ''' matching reference row while resetting that row's IstVerarbeitet. The three clauses
       ''' narrow step by step: document, then position, then reference row.
       ''' </summary>
       Friend Shared Sub ReservierungVerursacherSollbelegResetMengeVerarbeitet(man As Mandant, ByVal machineId As String, ByVal sessionId As Integer, ByVal mdeBelId As Long, ByVal mdeBelPosId As Integer, referenzBelPosId As Integer, referenzBelPosStId As Integer, ByVal diffMenge As Decimal, ByVal diffMengeBasis As Decimal, ByVal useMdeHistorie As Boolean)
           Dim commandText As StringBuilder
           Dim command As IGenericCommand
           Dim sqlClause1 As New StringBuilder
           Dim sqlClause2 As New StringBuilder
           Dim sqlClause3 As New StringBuilder
           sqlClause1.AppendFormat("Mandant = {0} AND MachineID = {1} AND SessionID = {2} AND MdeBelID = {3}", man.Id, SqlStrings.ToSqlString(machineId), sessionId, mdeBelId)
           ' clause2 and clause3 copy clause1 before the flag filter is added below, so that
           ' filter applies only to the document update.
           sqlClause2.Append(sqlClause1.ToString())
           sqlClause2.AppendFormat(" AND MdeBelPosID = {0}", mdeBelPosId)
           sqlClause3.Append(sqlClause2.ToString())
           sqlClause3.AppendFormat(" AND ReferenzBelPosID = {0} AND ReferenzBelPosStID = {1}", referenzBelPosId, referenzBelPosStId)
           ' Only documents that still have a flag set are rewritten. A document whose flags are
           ' both already 0 is left as it is.
           sqlClause1.Append(" AND ((IstVerarbeitet <> 0) OR (IstBearbeitet <> 0))")
           Const TAB As Char = ControlChars.Tab
           Const SEP As String = vbNewLine & vbTab
           commandText = New StringBuilder
           If (useMdeHistorie) Then
               commandText.Append("UPDATE abaMdeHistorieBelege SET IstVerarbeitet = 0, IstBearbeitet = 0 ")
           Else
               commandText.Append("UPDATE abaMdeBelege SET IstVerarbeitet = 0, IstBearbeitet = 0 ")
           End If
           commandText.AppendFormat(" WHERE {0}", sqlClause1)
           command = man.MainDevice.GenericConnection.CreateSqlStringCommand(commandText.ToString)
           command.ExecuteNonQuery()
           command = Nothing
           commandText = New StringBuilder()
           If (useMdeHistorie) Then
               ' Str always uses a period as the decimal separator, so 2.5 becomes " 2.5" whatever
               ' the culture. That keeps the literal valid SQL, and a MengeVerarbeitet of 10 with
               ' diffMenge 3 becomes 7.
               commandText.AppendFormat( _
                   "UPDATE abaMdeHistorieBelPos SET MengeVerarbeitet = MengeVerarbeitet - {0}", _
                   Str(diffMenge))
           Else
               commandText.AppendFormat( _
                   "UPDATE abaMdeBelegePositionen SET MengeVerarbeitet = MengeVerarbeitet - {0}", _
                   Str(diffMenge))
           End If
           commandText.AppendFormat(" WHERE {0}", sqlClause2)
           command = man.MainDevice.GenericConnection.CreateSqlStringCommand(commandText.ToString)
           command.ExecuteNonQuery()
           command = Nothing
           commandText = New StringBuilder()
           If (useMdeHistorie) Then
               commandText.AppendFormat( _
                   "UPDATE abaMdeHistorieBelPosRef SET MengeVerarbeitet = MengeVerarbeitet - {0}", _
                   Str(diffMenge))
           Else
               commandText.AppendFormat( _
                   "UPDATE abaMdeBelegePositionenReferenz SET MengeVerarbeitet = MengeVerarbeitet - {0}", _
                   Str(diffMenge))
           End If
           ' Only the reference row gets IstVerarbeitet reset. The position update above changes
           ' no flag.
           commandText.Append(", IstVerarbeitet = 0")
           commandText.AppendFormat(" WHERE {0}", sqlClause3)
           command = man.MainDevice.GenericConnection.CreateSqlStringCommand(commandText.ToString)
           command.ExecuteNonQuery()
           command = Nothing
       End Sub

       ''' <summary>
       ''' Closes the open Sollbelege of one production order by setting both IstBearbeitet and
       ''' IstVerarbeitet to -1. A document matches either through its own ReferenzBelID with
       ''' ReferenzTyp 'FA', or through any of its reference rows pointing to that order. Only the
       ''' live tables are touched, and the values are passed as parameters.
       ''' </summary>
       Public Shared Sub SollbelegDeaktivieren(man As Mandant, faBelID As Integer)
           Dim sqlClause As New StringBuilder
           sqlClause.Append("UPDATE abaMdeBelege")
           sqlClause.Append(" SET IstBearbeitet = -1")
           sqlClause.Append(" , IstVerarbeitet = -1")
           sqlClause.Append(" WHERE Mandant = @Mandant")
           sqlClause.Append("  AND IstSollbeleg = -1")
           ' Documents with both flags already set are skipped. A document with only one flag set
           ' gets both set.
           sqlClause.Append("  AND (IstBearbeitet = 0 OR IstVerarbeitet = 0)")
           sqlClause.Append("  AND (")
           sqlClause.Append("  (ReferenzBelID = @FaBelID AND ReferenzTyp = 'FA')")
           sqlClause.Append("  OR EXISTS (SELECT 1 FROM abaMdeBelegePositionenReferenz")
           sqlClause.Append("             WHERE abaMdeBelegePositionenReferenz.Mandant = abaMdeBelege.Mandant")
           sqlClause.Append("  			  AND abaMdeBelegePositionenReferenz.MachineID = abaMdeBelege.MachineID")
           sqlClause.Append(" 			  AND abaMdeBelegePositionenReferenz.SessionID = abaMdeBelege.SessionID")
           sqlClause.Append(" 			  AND abaMdeBelegePositionenReferenz.MdeBelID = abaMdeBelege.MdeBelID")
           sqlClause.Append(" 			  AND abaMdeBelegePositionenReferenz.ReferenzBelID = @FaBelID")
           sqlClause.Append(" 			  AND abaMdeBelegePositionenReferenz.ReferenzTyp = 'FA'")
           sqlClause.Append("            )")
           sqlClause.Append(" )")
           Dim sqlText As String = sqlClause.ToString
           Dim cmd As IGenericCommand
           cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlText, False)
           cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
           cmd.AppendInParameter("FaBelID", GetType(Integer), faBelID)
           ' Throw rethrows with the original stack, so any failure reaches the caller unchanged.
           Try
               cmd.ExecuteNonQuery()
           Catch ex As Exception
               Throw
           End Try
       End Sub
 
       ''' <summary>
       ''' True when another unprocessed, non-Soll MDE document shares this document's kennzeichen,
       ''' ReferenzTyp and ReferenzBelID. The given document itself never counts.
       ''' </summary>
       Public Shared Function ZielbelegFortsetzenUnverarbeiteterMdeBelegExists(man As Mandant, ByVal mdeBeleg As MdeBeleg) As Boolean
           Dim sqlCond As String = ZielbelegFortsetzenUnverarbeiteterMdeBelegClauseMain(man, mdeBeleg)
           Return man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelID", "abaMdeBelege", sqlCond.ToString())
       End Function

       ''' <summary>
       ''' Same as the other overload, but also requires ZielbelegDrucken to equal the given value,
       ''' with NULL counting as 0.
       ''' </summary>
       Public Shared Function ZielbelegFortsetzenUnverarbeiteterMdeBelegExists(man As Mandant, ByVal mdeBeleg As MdeBeleg, ByVal zielbelegDruckenValue As Short) As Boolean
           Dim sqlCond As String = ZielbelegFortsetzenUnverarbeiteterMdeBelegClause(man, mdeBeleg, zielbelegDruckenValue)
           Return man.MainDevice.GenericConnection.Lookup.RowExists("MdeBelID", "abaMdeBelege", sqlCond.ToString())
       End Function

       ''' <summary>
       ''' Sets ZielbelegDrucken on the oldest matching document, by Belegdatum, whose
       ''' ZielbelegDrucken is 0 or NULL. If no document matches, nothing changes. On equal
       ''' Belegdatum values, TOP (1) picks one of them without a defined order.
       ''' </summary>
       Public Shared Sub ZielbelegFortsetzenUpdateZielbelegDrucken(man As Mandant, ByVal mdeBeleg As MdeBeleg, ByVal zielbelegDruckenNewValue As Short)
           Const VERBOSE As Boolean = False
           Const SEP As String = vbTab

           Dim sqlClause As String
           Dim commandText As New StringBuilder()

           sqlClause = ZielbelegFortsetzenUnverarbeiteterMdeBelegClause(man, mdeBeleg, 0)

           commandText.Append("UPDATE abaMdeBelege")
           commandText.AppendFormat(" SET ZielbelegDrucken = {0}", zielbelegDruckenNewValue)
           commandText.Append(" FROM (")
           ' The clause's columns are unqualified, so they resolve against the subquery's own
           ' abaMdeBelege.
           commandText.Append(SEP & "SELECT TOP (1) abaMdeBelege.*")
           commandText.AppendFormat("        FROM abaMdeBelege ")
           commandText.AppendFormat(" WHERE {0}", sqlClause)
           commandText.Append(SEP & "ORDER BY abaMdeBelege.Belegdatum")
           commandText.Append(") AS t")
           ' Joining on the full four-part key limits the update to the single row chosen by TOP
           ' (1).
           commandText.Append(" WHERE abaMdeBelege.Mandant = t.Mandant AND abaMdeBelege.MachineID = t.MachineID AND abaMdeBelege.SessionID = t.SessionID AND abaMdeBelege.MdeBelID = t.MdeBelID")

           man.MainDevice.GenericConnection.ExecuteNonQuery(commandText.ToString())
       End Sub

       Private Shared Function ZielbelegFortsetzenUnverarbeiteterMdeBelegClauseMain(man As Mandant, ByVal mdeBeleg As MdeBeleg) As String
           Dim sqlClause As New StringBuilder
           sqlClause.AppendFormat(" Mandant={0}", man.Id)
           ' The parentheses group the three key comparisons, so NOT leaves out only the exact
           ' given document. Another document that merely shares its MachineID still qualifies.
           sqlClause.AppendFormat(" AND NOT ((MachineID={0})", SqlStrings.ToSqlString(mdeBeleg.MachineID))
           sqlClause.AppendFormat(" AND (SessionID={0})", mdeBeleg.SessionId)
           sqlClause.AppendFormat(" AND (MdeBelID={0}))", mdeBeleg.MdeBelID)
           sqlClause.AppendFormat(" AND MdeBelegkennzeichen={0}", SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))
           sqlClause.AppendFormat(" AND ReferenzTyp={0}", SqlStrings.ToSqlString(mdeBeleg.ReferenzTyp))
           sqlClause.AppendFormat(" AND ReferenzBelID={0}", mdeBeleg.ReferenzBelId)
           ' Flags compare against 0 for false, in line with the -1 used for true.
           sqlClause.Append(" AND IstSollbeleg=0")
           sqlClause.Append(" AND IstVerarbeitet=0")
           Return sqlClause.ToString
       End Function

       Private Shared Function ZielbelegFortsetzenUnverarbeiteterMdeBelegClause(man As Mandant, ByVal mdeBeleg As MdeBeleg, ByVal zielbelegDruckenValue As Short) As String
           Dim sqlClause As StringBuilder
           Dim sqlCondMain As String
           sqlClause = New StringBuilder()
           sqlCondMain = ZielbelegFortsetzenUnverarbeiteterMdeBelegClauseMain(man, mdeBeleg)
           sqlClause.Append(sqlCondMain)
           ' ISNULL makes a missing ZielbelegDrucken act as 0. A value of 0 matches rows holding
           ' NULL or 0, while a value of 1 matches only rows holding 1.
           sqlClause.AppendFormat(" AND ISNULL(ZielbelegDrucken, 0)={0}", zielbelegDruckenValue)
           Return sqlClause.ToString
       End Function

#End Region

End Class
