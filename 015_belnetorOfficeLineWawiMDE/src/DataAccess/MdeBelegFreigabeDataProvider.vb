' Builds and runs queries against MDE documents (abaMdeBelege) joined to their position
' references, limited to documents flagged as target documents. A single private clause builder
' turns the filter arguments into a WHERE text. The two public GetMdeSollbelegPosClause overloads
' route either one position and sub-position pair or a list of position IDs into that builder.
' MdeSollbelegPosExist and MdeSollbelegeKeySelectCommand wrap the resulting text in a COUNT or a
' DISTINCT key SELECT, and the GetMdeBelegartenClause functions produce standalone conditions on
' abaMdeBelege.MdeBelegkennzeichen that fit as the extra filter text. All statements run on the
' client's main device connection.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Namespace DataAccess

    Public Class MdeBelegFreigabeDataProvider

        ''' <summary>
        ''' Answers whether at least one reference row matches the filters for a single position and
        ''' optional sub-position; a zero for either ID leaves that condition out. The count is over
        ''' joined reference rows, so one document with two matching positions counts as 2 and still
        ''' gives True.
        ''' </summary>
        Public Shared Function MdeSollbelegPosExist(ByVal man As Mandant, ByVal referenzTyp As String, ByVal referenzBelId As Integer, ByVal referenzBelPosId As Integer, ByVal referenzBelPosStId As Integer, ByVal nurStatusNeu As Boolean, ByVal nurStatusBearbeitet As Boolean, ByVal mdeBelegArtKz As String, ByVal filterClause As String) As Boolean

            Dim cmd As IGenericCommand
            Dim sqlClause As String
            Dim sql As System.Text.StringBuilder

            sqlClause = MdeBelegFreigabeDataProvider.GetMdeSollbelegPosClause(man, referenzTyp, referenzBelId, referenzBelPosId, referenzBelPosStId, nurStatusNeu, nurStatusBearbeitet, mdeBelegArtKz, filterClause)

            sql = New System.Text.StringBuilder()

            sql.Append("SELECT COUNT(*) AS Anzahl")
            ' ReadUncommitted lets the count see rows that other transactions have not committed
            ' yet, and the query does not wait on their locks.
            sql.Append(" FROM abaMdeBelege WITH(ReadUncommitted)")
            sql.Append(" INNER JOIN abaMdeBelegePositionenReferenz WITH(ReadUncommitted)")
            ' The join on client, device, session and document ID attaches each document head to
            ' every one of its position references, giving one row per reference.
            sql.Append(" ON abaMdeBelege.Mandant = abaMdeBelegePositionenReferenz.Mandant ")
            sql.Append(" AND abaMdeBelege.MachineID = abaMdeBelegePositionenReferenz.MachineID")
            sql.Append(" AND abaMdeBelege.SessionId = abaMdeBelegePositionenReferenz.SessionId")
            sql.Append(" AND abaMdeBelege.MdeBelID = abaMdeBelegePositionenReferenz.MdeBelID")
            sql.AppendFormat(" WHERE {0}", sqlClause)

            cmd = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql.ToString())

            Using rd As IGenericReader = cmd.ExecuteReader()
                ' COUNT(*) normally returns exactly one row; the False below covers a reader that
                ' returns none.
                If rd.Read Then
                    Return rd.GetInt32("Anzahl") > 0
                End If
            End Using

            Return False

        End Function

        ''' <summary>
        ''' This list variant matches positions with an IN list built from referenzBelPosIdList
        ''' instead of one position and sub-position ID. An empty or Nothing list drops the position
        ''' filter entirely, so any position of the referenced document counts.
        ''' </summary>
        Public Shared Function MdeSollbelegPosExist(ByVal man As Mandant, ByVal referenzTyp As String, ByVal referenzBelId As Integer, ByVal referenzBelPosIdList As IList(Of Integer), ByVal nurStatusNeu As Boolean, ByVal nurStatusBearbeitet As Boolean, ByVal mdeBelegArtKz As String, ByVal filterClause As String) As Boolean

            Dim cmd As IGenericCommand
            Dim sqlClause As String
            Dim sql As System.Text.StringBuilder

            sqlClause = MdeBelegFreigabeDataProvider.GetMdeSollbelegPosClause(man, referenzTyp, referenzBelId, referenzBelPosIdList, nurStatusNeu, nurStatusBearbeitet, mdeBelegArtKz, filterClause)

            sql = New System.Text.StringBuilder()

            sql.Append("SELECT COUNT(*) AS Anzahl")
            sql.Append(" FROM abaMdeBelege WITH(ReadUncommitted)")
            sql.Append(" INNER JOIN abaMdeBelegePositionenReferenz WITH(ReadUncommitted)")
            sql.Append(" ON abaMdeBelege.Mandant = abaMdeBelegePositionenReferenz.Mandant ")
            sql.Append(" AND abaMdeBelege.MachineID = abaMdeBelegePositionenReferenz.MachineID")
            sql.Append(" AND abaMdeBelege.SessionId = abaMdeBelegePositionenReferenz.SessionId")
            sql.Append(" AND abaMdeBelege.MdeBelID = abaMdeBelegePositionenReferenz.MdeBelID")
            sql.AppendFormat(" WHERE {0}", sqlClause)

            cmd = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql.ToString())

            Using rd As IGenericReader = cmd.ExecuteReader()
                If rd.Read Then
                    Return rd.GetInt32("Anzahl") > 0
                End If
            End Using

            Return False

        End Function

        ''' <summary>
        ''' Returns the command unexecuted, so the caller runs it and owns the reader it opens.
        ''' DISTINCT folds the per-reference rows of the join back into one key per document: a
        ''' document with three matching positions yields a single MachineID/SessionID/MdeBelID row.
        ''' The ORDER BY gives a stable sequence by those keys.
        ''' </summary>
        Public Shared Function MdeSollbelegeKeySelectCommand(ByVal man As Mandant, ByVal referenzTyp As String, ByVal referenzBelId As Integer, ByVal referenzBelPosIdList As IList(Of Integer), ByVal nurStatusNeu As Boolean, ByVal nurStatusBearbeitet As Boolean, ByVal mdeBelegArtKz As String, ByVal filterClause As String) As IGenericCommand

            Dim cmd As IGenericCommand
            Dim sqlClause As String
            Dim sql As System.Text.StringBuilder

            sqlClause = MdeBelegFreigabeDataProvider.GetMdeSollbelegPosClause(man, referenzTyp, referenzBelId, referenzBelPosIdList, nurStatusNeu, nurStatusBearbeitet, mdeBelegArtKz, filterClause)

            sql = New System.Text.StringBuilder()

            sql.Append("SELECT DISTINCT abaMdeBelege.MachineID, abaMdeBelege.SessionID, abaMdeBelege.MdeBelID")
            sql.Append(" FROM abaMdeBelege WITH(ReadUncommitted)")
            sql.Append(" INNER JOIN abaMdeBelegePositionenReferenz WITH(ReadUncommitted)")
            sql.Append(" ON abaMdeBelege.Mandant = abaMdeBelegePositionenReferenz.Mandant ")
            sql.Append(" AND abaMdeBelege.MachineID = abaMdeBelegePositionenReferenz.MachineID")
            sql.Append(" AND abaMdeBelege.SessionId = abaMdeBelegePositionenReferenz.SessionId")
            sql.Append(" AND abaMdeBelege.MdeBelID = abaMdeBelegePositionenReferenz.MdeBelID")
            sql.AppendFormat(" WHERE {0}", sqlClause)
            sql.AppendFormat(" ORDER BY abaMdeBelege.MachineID, abaMdeBelege.SessionID, abaMdeBelege.MdeBelID")

            cmd = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sql.ToString())

            Return cmd

        End Function

        ''' <summary>
        ''' Single-position entry point: passes Nothing as the list, so no IN condition is emitted.
        ''' </summary>
        Public Shared Function GetMdeSollbelegPosClause(ByVal man As Mandant, ByVal referenzTyp As String, ByVal referenzBelId As Integer, ByVal referenzBelPosId As Integer, ByVal referenzBelPosStId As Integer, ByVal nurStatusNeu As Boolean, ByVal nurStatusBearbeitet As Boolean, ByVal mdeBelegArtKz As String, ByVal filterClause As String) As String
            Return GetMdeSollbelegPosClause(man, referenzTyp, referenzBelId, referenzBelPosId, referenzBelPosStId, Nothing, nurStatusNeu, nurStatusBearbeitet, mdeBelegArtKz, filterClause)
        End Function

        ''' <summary>
        ''' List entry point: passes 0 for both single IDs, which the builder treats as no condition
        ''' because it filters on them only when they are greater than 0.
        ''' </summary>
        Public Shared Function GetMdeSollbelegPosClause(ByVal man As Mandant, ByVal referenzTyp As String, ByVal referenzBelId As Integer, ByVal referenzBelPosIdList As IList(Of Integer), ByVal nurStatusNeu As Boolean, ByVal nurStatusBearbeitet As Boolean, ByVal mdeBelegArtKz As String, ByVal filterClause As String) As String
            Return GetMdeSollbelegPosClause(man, referenzTyp, referenzBelId, 0, 0, referenzBelPosIdList, nurStatusNeu, nurStatusBearbeitet, mdeBelegArtKz, filterClause)
        End Function

        ''' <summary>
        ''' Builds the condition text with named placeholders, then attaches the values through a
        ''' separate command and returns its DynamicSql. The outer statements in this class add no
        ''' parameters of their own and use the returned text verbatim as their WHERE clause.
        ''' </summary>
        Private Shared Function GetMdeSollbelegPosClause(ByVal man As Mandant, ByVal referenzTyp As String, ByVal referenzBelId As Integer, ByVal referenzBelPosId As Integer, ByVal referenzBelPosStId As Integer, ByVal referenzBelPosIdList As IList(Of Integer), ByVal statusNeu As Boolean, ByVal statusBearbeitet As Boolean, ByVal mdeBelegArtKz As String, ByVal filterClause As String) As String

            Dim cmd As IGenericCommand
            Dim sql As System.Text.StringBuilder
            Dim sqlClause As String

            sql = New System.Text.StringBuilder()
            Dim refBelPosIdSb As New System.Text.StringBuilder()

            ' Position IDs are integers, so they are written in as literals: a list of 10, 12 and
            ' 15 becomes "10,12,15" and later "ReferenzBelPosID IN (10,12,15)".
            If referenzBelPosIdList IsNot Nothing Then
                For Each refBelPos As Integer In referenzBelPosIdList
                    If refBelPosIdSb.Length > 0 Then
                        refBelPosIdSb.Append(",")
                    End If
                    refBelPosIdSb.Append(refBelPos.ToString())
                Next
            End If

            ' In-Parameter erst in einem zweiten Arbeitsschritt einbauen
            sql.Append("(abaMdeBelege.Mandant = @Mandant)")
            ' Only target documents qualify; -1 is the value these clauses use for set flag
            ' columns.
            sql.Append(" AND (abaMdeBelege.IstSollbeleg = -1)")
            sql.Append(" AND (abaMdeBelegePositionenReferenz.ReferenzTyp = @ReferenzTyp)")

            ' Any non-zero document ID filters, including a negative one, whereas the position and
            ' sub-position IDs below filter only when greater than 0.
            If referenzBelId <> 0 Then
                sql.Append(" AND (abaMdeBelegePositionenReferenz.ReferenzBelID = @ReferenzBelID)")
            End If

            If refBelPosIdSb.Length > 0 Then
                sql.AppendFormat(" AND (abaMdeBelegePositionenReferenz.ReferenzBelPosID IN ({0}) )", refBelPosIdSb.ToString())
            End If

            If referenzBelPosId > 0 Then
                sql.Append(" AND (abaMdeBelegePositionenReferenz.ReferenzBelPosID = @ReferenzBelPosID)")
            End If

            If referenzBelPosStId > 0 Then
                sql.Append(" AND (abaMdeBelegePositionenReferenz.ReferenzBelPosStID = @ReferenzBelPosStID)")
            End If

            ' statusNeu wins if both flags are set. New means InBearbeitung is empty or NULL and
            ' both processed flags are 0. statusBearbeitet negates that whole group, so a document
            ' matches as soon as any one of the three indicates work on it. With both flags False,
            ' no status condition is added.
            If statusNeu Then
                sql.Append(" AND ((abaMdeBelege.InBearbeitung IS NULL OR abaMdeBelege.InBearbeitung = '')")
                sql.Append(" AND (abaMdeBelege.IstBearbeitet = 0)")
                sql.Append(" AND (abaMdeBelege.IstVerarbeitet = 0))")
            ElseIf statusBearbeitet Then
                sql.Append(" AND NOT ((abaMdeBelege.InBearbeitung IS NULL OR abaMdeBelege.InBearbeitung = '')")
                sql.Append(" AND (abaMdeBelege.IstBearbeitet = 0)")
                sql.Append(" AND (abaMdeBelege.IstVerarbeitet = 0))")
            End If

            ' Len returns 0 for Nothing as well as for an empty string, so either one skips the
            ' document kind filter.
            If Len(mdeBelegArtKz) > 0 Then
                sql.Append(" AND (abaMdeBelege.MdeBelegkennzeichen = @MdeBelegkennzeichen)")
            End If

            ' The extra filter goes in as raw SQL inside parentheses, so its own OR terms cannot
            ' escape the surrounding AND chain.
            If Len(filterClause) > 0 Then
                sql.AppendFormat(" AND ({0})", filterClause)
            End If

            sqlClause = sql.ToString()

            cmd = (DirectCast(man.MainDevice, GenericDevice)).GenericConnection.CreateSqlStringCommand(sqlClause)

            ' All six values are appended whether or not their placeholder was emitted above;
            ' Mandant is passed as Short from man.Id.
            cmd.AppendInParameter("Mandant", GetType(Short), man.Id)

            cmd.AppendInParameter("ReferenzTyp", GetType(String), referenzTyp)
            cmd.AppendInParameter("ReferenzBelID", GetType(Integer), referenzBelId)
            cmd.AppendInParameter("ReferenzBelPosID", GetType(Integer), referenzBelPosId)
            cmd.AppendInParameter("ReferenzBelPosStID", GetType(Integer), referenzBelPosStId)
            cmd.AppendInParameter("MdeBelegkennzeichen", GetType(String), mdeBelegArtKz)

            Return cmd.DynamicSql

        End Function

        ''' <summary>
        ''' Restricts to document kinds flagged for sales shipping; nurAktiv additionally requires
        ''' the kind to be active.
        ''' </summary>
        Public Shared Function GetMdeBelegartenClauseVersandVk(ByVal nurAktiv As Boolean) As String
            Return If(nurAktiv, "abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten WHERE (IstVersandVK = -1) AND (Aktiv = -1) )", "abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten WHERE (IstVersandVK = -1) )")
        End Function

        ''' <summary>
        ''' Covers purchase kinds, and mitLagerbewegungen widens this to stock movement kinds too.
        ''' The inner parentheses keep the active condition applying to both: nurAktiv and
        ''' mitLagerbewegungen together give "((IstEKBeleg = -1) OR (IstLagerbewegung = -1)) AND
        ''' (Aktiv = -1)".
        ''' </summary>
        Public Shared Function GetMdeBelegartenClauseEinkauf(ByVal nurAktiv As Boolean, ByVal mitLagerbewegungen As Boolean) As String

            Dim sql As New System.Text.StringBuilder()

            If Not mitLagerbewegungen Then
                sql.Append("(IstEKBeleg = -1)")
            Else
                sql.Append("((IstEKBeleg = -1) OR (IstLagerbewegung = -1))")
            End If

            If nurAktiv Then
                sql.Append(" AND (Aktiv = -1)")
            End If

            Return String.Format("abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten WHERE {0} )", sql)

        End Function

        ''' <summary>
        ''' Sales counterpart of the purchase clause, built the same way with IstVKBeleg in place of
        ''' IstEKBeleg.
        ''' </summary>
        Public Shared Function GetMdeBelegartenClauseVerkauf(ByVal nurAktiv As Boolean, ByVal mitLagerbewegungen As Boolean) As String

            Dim sql As New System.Text.StringBuilder()

            If Not mitLagerbewegungen Then
                sql.Append("(IstVKBeleg = -1)")
            Else
                sql.Append("((IstVKBeleg = -1) OR (IstLagerbewegung = -1))")
            End If

            If nurAktiv Then
                sql.Append(" AND (Aktiv = -1)")
            End If

            Return String.Format("abaMdeBelege.MdeBelegkennzeichen IN (SELECT Kennzeichen FROM abaMdeBelegarten WHERE {0} )", sql)

        End Function

    End Class

End Namespace
