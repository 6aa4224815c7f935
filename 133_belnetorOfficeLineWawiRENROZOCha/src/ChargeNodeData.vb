' Builds trees of production lots, each node identified by the key "Artikel:AuspraegungId:Charge",
' and can write a tree to dalnoViaBaum. A root comes either from the type 6 feedback rows of one
' production document or from one given lot. FillChargeHierarchy then adds children from two
' sources: goods-input rows in dalnoViaWareneinsatz, and type 2 feedback rows for the document IDs
' held in the node's FaBelIdsFM. One case-insensitive visited set of keys is shared across the
' whole build, so each lot appears at most once in a tree and cyclic data cannot recurse forever.
' SaveBaum replaces the rows of the current connection with the finished tree, level by level.
Imports System.Xml
Imports Renlarex
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Imports System.Xml.Serialization

''' <summary>
''' Builds lot trees whose node identity is the key "Artikel:AuspraegungId:Charge", and stores
''' them in dalnoViaBaum under the current connection ID.
''' </summary>
Public Class ChargeNodeData

	#Region "START Charge Data"

	''' <summary>
	''' Each distinct lot found in the document's type 6 feedback becomes one root. Every root is
	''' expanded with the same visited set, so a lot already placed under an earlier root is not
	''' repeated under a later one. The dictionary's enumeration order decides which root gets such
	''' a lot.
	''' </summary>
	Public Shared Function GetChargeHierarchy(man As Mandant, faBelId As Integer) As Dictionary(Of String, ChargeNode)
		'String for charge HashCode -> Visit Node = false
		Dim initedNodes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

		Dim nodes As New Dictionary(Of String, ChargeNode)
		Dim node As ChargeNode

		'Primäre Artikelnummern suchen
		Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(
			GetFaArtikelChargenSelect(man, faBelId, CShort(6)))

			' Several rows can share one lot key; the node is created once and every row's BelId
			' is added to it.
			While (reader.Read)
				'Angelegtes Node lesen
				node = getChargenNode(
					Core.Tools.ConversionHelper.ToString(reader("Artikelnummer")),
					Core.Tools.ConversionHelper.ToInt32(reader("AuspraegungId")),
					Core.Tools.ConversionHelper.ToString(reader("Charge")), nodes)

				'Fertigungsbelege referenzieren
				node.FaBelIdsFM.Add(Core.Tools.ConversionHelper.ToInt32(reader("BelId")))

				' Roots are marked visited before any expansion, so no root can reappear as a
				' child of another root.
				If Not initedNodes.Contains(String.Format("{0}:{1}:{2}", node.Artikel, node.AuspraegungId, node.Charge)) Then
					initedNodes.Add(String.Format("{0}:{1}:{2}", node.Artikel, node.AuspraegungId, node.Charge))
				End If
			End While
		End Using

		' Expansion runs only after all roots and their BelIds are collected, so every root's
		' FaBelIdsFM is complete when its type 2 children are read.
		For Each node In nodes.Values
			FillChargeHierarchy(man, node, True, initedNodes)
		Next

		Return nodes
	End Function

	''' <summary>
	''' The document IDs are loaded before expansion because FillChargeHierarchiePps does nothing
	''' for a node whose FaBelIdsFM is empty.
	''' </summary>
	Public Shared Function GetChargeHierarchy(man As Mandant, artikel As String, auspraegungId As Integer, charge As String) As ChargeNode
		'String for charge HashCode -> Visit Node = false
		Dim initedNodes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

		'Charge auf dem die Baumstruktur aufbauen soll
		Dim node = New ChargeNode() With {.Artikel = artikel, .Charge = charge, .AuspraegungId = auspraegungId}

		'Fertigungs-Belege lesen
		fillFMBelIds(man, node)

		initedNodes.Add(String.Format("{0}:{1}:{2}", artikel, auspraegungId, charge))

		FillChargeHierarchy(man, node, True, initedNodes)

		Return node
	End Function

	''' <summary>
	''' Only the rows of this connection are removed, so other connections' trees in the same table
	''' stay intact.
	''' </summary>
	Public Shared Sub ClearBaumTable(man As Mandant)
		'Tabelle leeren
		man.MainDevice.GenericConnection.ExecuteNonQuery(
			String.Format("DELETE FROM dalnoViaBaum WHERE ConnId = {0}", man.MultiUserServiceMain.ConnectionId))
	End Sub

	''' <summary>
	''' The old rows are deleted first so the table holds exactly one tree per connection, written
	''' from the root at level 1.
	''' </summary>
	Public Shared Sub SaveBaum(man As Mandant, node As ChargeNode)
		'Tabelle leeren
		man.MainDevice.GenericConnection.ExecuteNonQuery(
			String.Format("DELETE FROM dalnoViaBaum WHERE ConnId = {0}", man.MultiUserServiceMain.ConnectionId))

		saveBaum(man, node, Nothing, 1)
	End Sub

	''' <summary>
	''' Pre-order walk: the node's row is inserted before its children. Ebene grows by one per
	''' level, so root = 1, child = 2, grandchild = 3.
	''' </summary>
	Private Shared Sub saveBaum(man As Mandant, node As ChargeNode, parentNode As ChargeNode, ebene As Integer)
		Dim strSQL As New System.Text.StringBuilder()

		strSQL.Append("INSERT INTO dalnoViaBaum")
		strSQL.Append("(ConnId, Mandant, Artikel, AuspraegungId, Charge, Ebene, ParentArtikel, ParentAuspraegungId, ParentCharge)")
		strSQL.Append(" VALUES ")
		' ISNULL turns the null parent values of the root into '' and 0, so the root row can be
		' found by its empty parent.
		strSQL.Append("(@ConnId, @Mandant, @Artikel, @AuspraegungId, @Charge, @Ebene, ISNULL(@ParentArtikel, ''),  ISNULL(@ParentAuspraegungId, 0), ISNULL(@ParentCharge, ''))")
		Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(strSQL.ToString)

		cmd.AppendInParameter("ConnId", GetType(Integer), man.MultiUserServiceMain.ConnectionId)
		cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
		cmd.AppendInParameter("Ebene", GetType(Integer), ebene)

		cmd.AppendInParameter("Artikel", GetType(String), node.Artikel)
		cmd.AppendInParameter("Charge", GetType(String), node.Charge)
		cmd.AppendInParameter("AuspraegungId", GetType(String), node.AuspraegungId)

		If parentNode Is Nothing Then
			cmd.AppendInParameter("ParentArtikel", GetType(String), Nothing)
			cmd.AppendInParameter("ParentCharge", GetType(String), Nothing)
			cmd.AppendInParameter("ParentAuspraegungId", GetType(Integer), Nothing)
		Else
			cmd.AppendInParameter("ParentArtikel", GetType(String), parentNode.Artikel)
			cmd.AppendInParameter("ParentCharge", GetType(String), parentNode.Charge)
			cmd.AppendInParameter("ParentAuspraegungId", GetType(String), parentNode.AuspraegungId)
		End If

		cmd.ExecuteNonQuery()

		' Children are saved with this node as parent, which fills the Parent* columns used to
		' rebuild the hierarchy.
		For Each subnode As ChargeNode In node.NestedChargen
			saveBaum(man, subnode, node, ebene + 1)
		Next
	End Sub

	''' <summary>
	''' WE children are read before PPS children. A lot found both ways is added only once, under
	''' the WE source, because the first pass marks it visited. With deep = False only direct
	''' children are added, and those children get no document IDs.
	''' </summary>
	Public Shared Sub FillChargeHierarchy(man As Mandant, node As ChargeNode, deep As Boolean, initedNodes As HashSet(Of String))
		'Stück Rückmeldung lesen und WE-Zugänge (Chargen-Hierarchie)
		FillChargeHierarchieWE(man, node, initedNodes)

		'PPS Belege lesen
		FillChargeHierarchiePps(man, node, initedNodes)

		If deep Then
			For Each subnode As ChargeNode In node.NestedChargen
				' Each child's document IDs must be loaded before it is expanded; otherwise its
				' PPS step would exit at once.
				fillFMBelIds(man, subnode)
				FillChargeHierarchy(man, subnode, deep, initedNodes)
			Next
		End If
	End Sub

	''' <summary>
	''' Post-order: children get their match code before the node itself, taken from the cache by
	''' article number only.
	''' </summary>
	Public Shared Sub FillMatchcode(man As Mandant, node As ChargeNode, artCache As ArtikelCache)
		For Each subnode As ChargeNode In node.NestedChargen
			FillMatchcode(man, subnode, artCache)
		Next

		node.Matchcode = artCache.MatchCode(node.Artikel)
	End Sub

	#End Region

	#Region "START Charge Data Private Functions"

	''' <summary>
	''' Get-or-add on the key "Artikel:AuspraegungId:Charge", e.g. "4711:0:L12". Repeated calls for
	''' the same lot return the same instance.
	''' </summary>
	Private Shared Function getChargenNode(artikel As String, auspraegungId As Integer, charge As String, nodes As Dictionary(Of String, ChargeNode)) As ChargeNode
		Dim key As String = String.Format("{0}:{1}:{2}", artikel, auspraegungId, charge)
		If Not nodes.ContainsKey(key) Then
			nodes.Add(key, New ChargeNode() With {.Artikel = artikel, .AuspraegungId = auspraegungId, .Charge = charge})
		End If

		Return nodes(key)
	End Function

	#End Region

	#Region "START Charge Data Privat Functions"

	Private Shared Function getWEChargenSelect(man As Mandant, artikel As String, auspraegungId As Integer, charge As String) As String
		Dim sql As New System.Text.StringBuilder

		' Filters on the consuming lot and returns the distinct input lots (the WE* columns)
		' recorded against it.
		sql.Append("SELECT Distinct WeArtikelnummer as Artikelnummer, WEAuspraegungId as AuspraegungId, WECharge as Charge FROM dalnoViaWareneinsatz cwe with (readuncommitted)")
		sql.AppendFormat(" WHERE Mandant = {0} AND Artikelnummer = {1} AND AuspraegungId = {2} AND Charge = {3}",
			man.Id,
			Core.Tools.SqlStrings.ToSqlString(artikel),
			auspraegungId,
			Core.Tools.SqlStrings.ToSqlString(charge))

		Return sql.ToString
	End Function

	''' <summary>
	''' Shared FROM/JOIN part without a WHERE clause. The inner join with ELBELORArtikel drops
	''' feedback rows whose article has no master record.
	''' </summary>
	Private Shared Function getFaArtikelChargeSelect() As Object
		' DISTINCT collapses repeated lot rows of one feedback into one row per article, variant,
		' lot and BelId.
		Dim sql As New System.Text.StringBuilder()
		sql.AppendFormat("SELECT Distinct r.Artikelnummer, r.AuspraegungId, rc.Charge, r.BelId FROM ELBELORPpsRueckmeldungen r with (readuncommitted)")
		sql.Append(" INNER JOIN ELBELORPpsRueckmeldungenChargen rc with (readuncommitted)")
		sql.Append(" 	on r.Mandant = rc.Mandant")
		sql.Append(" 	and r.RueckmeldungID = rc.RueckmeldungID")
		sql.Append(" INNER JOIN ELBELORArtikel a with (readuncommitted)")
		sql.Append(" 	on r.Mandant = a.Mandant")
		sql.Append(" 	and r.Artikelnummer = a.Artikelnummer")

		Return sql.ToString
	End Function

	Private Shared Sub FillChargeHierarchieWE(man As Mandant, node As ChargeNode, initedNodes As HashSet(Of String))
		Using readerWE As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(
			getWEChargenSelect(man, node.Artikel, node.AuspraegungId, node.Charge))

			' A row whose key is already visited anywhere in the tree is skipped. This stops
			' cycles and stops one lot from being attached twice.
			While readerWE.Read()
				'' Lesen, ob der Knoten schon in der Hierarchy existiert
				If initedNodes.Contains(String.Format("{0}:{1}:{2}", Core.Tools.ConversionHelper.ToString(readerWE("Artikelnummer")), Core.Tools.ConversionHelper.ToInt32(readerWE("AuspraegungId")), Core.Tools.ConversionHelper.ToString(readerWE("Charge")))) Then
					Continue While
				End If

				Dim subNode = New ChargeNode() With {
					.Artikel = Core.Tools.ConversionHelper.ToString(readerWE("Artikelnummer")),
					.Charge = Core.Tools.ConversionHelper.ToString(readerWE("Charge")),
					.AuspraegungId = Core.Tools.ConversionHelper.ToInt32(readerWE("AuspraegungId")),
					.Parent = node}
				' The new child takes the current node as Parent and is marked visited right
				' after, so later rows and later branches skip it.
				If Not node.NestedChargen.Contains(subNode.ToString) Then
					node.NestedChargen.Add(subNode)
				End If

				initedNodes.Add(String.Format("{0}:{1}:{2}", subNode.Artikel, subNode.AuspraegungId, subNode.Charge))
			End While
		End Using
	End Sub

	Private Shared Sub FillChargeHierarchiePps(man As Mandant, node As ChargeNode, initedNodes As HashSet(Of String))
		'Primäre Artikelnummern suchen
		If 0 = node.FaBelIdsFM.Count Then
			Exit Sub
		End If

		Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(
			GetFaArtikelChargenSelect(man, node.FaBelIdsFM.ToArray, CShort(2)))

			' Same skip-and-mark rule as the WE pass, using the same shared visited set.
			While (reader.Read)
				If initedNodes.Contains(String.Format("{0}:{1}:{2}", Core.Tools.ConversionHelper.ToString(reader("Artikelnummer")), Core.Tools.ConversionHelper.ToInt32(reader("AuspraegungId")), Core.Tools.ConversionHelper.ToString(reader("Charge")))) Then
					Continue While
				End If

				Dim subNode = New ChargeNode With {
					.Artikel = Core.Tools.ConversionHelper.ToString(reader("Artikelnummer")),
					.Charge = Core.Tools.ConversionHelper.ToString(reader("Charge")),
					.AuspraegungId = Core.Tools.ConversionHelper.ToInt32(reader("AuspraegungId")),
					.Parent = node}
				If Not node.NestedChargen.Contains(subNode.ToString) Then
					node.NestedChargen.Add(subNode)
				End If

				initedNodes.Add(String.Format("{0}:{1}:{2}", subNode.Artikel, subNode.AuspraegungId, subNode.Charge))
			End While
		End Using
	End Sub

	''' <summary>
	''' Adds the BelId of every type 6 feedback row for this lot; the caller relies on this before
	''' the PPS pass.
	''' </summary>
	Private Shared Sub fillFMBelIds(man As Mandant, charge As ChargeNode)
		Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(
			GetFaArtikelChargenSelect(man, charge.Artikel, charge.AuspraegungId, charge.Charge, CShort(6)))

			While (reader.Read)
				charge.FaBelIdsFM.Add(Core.Tools.ConversionHelper.ToInt32(reader("BelId")))
			End While
		End Using
	End Sub

	#End Region

	#Region "START Charge Data Select Statements"

	Private Shared Function GetFaArtikelChargenSelect(man As Mandant, faBelId As Integer, type As Int16) As String
		Return GetFaArtikelChargenSelect(man, New Integer() {faBelId}, type)
	End Function

	''' <summary>
	''' The BelId filter depends on the count: {17} gives "AND r.BelId = 17", {17,23} gives "AND
	''' r.BelId IN (17,23)", and an empty array adds no filter at all.
	''' </summary>
	Private Shared Function GetFaArtikelChargenSelect(man As Mandant, faBelIds As Integer(), type As Int16) As String
		Dim sql As New System.Text.StringBuilder()

		' The FROM/JOIN part comes back typed as Object; Append writes its string value.
		sql.Append(getFaArtikelChargeSelect)
		sql.AppendFormat(" WHERE r.Mandant = {0} AND r.Typ = {1} ", man.Id, type)

		If faBelIds.Length = 1 Then
			sql.AppendFormat(" AND r.BelId = {0}", faBelIds(0))
		ElseIf faBelIds.Length > 1 Then
			sql.AppendFormat(" AND r.BelId IN ({0})", String.Join(",", faBelIds))
		End If

		Return sql.ToString
	End Function

	''' <summary>
	''' Selects the feedback rows of one lot. Strings are quoted through ToSqlString, while numbers
	''' are put in as they are.
	''' </summary>
	Private Shared Function GetFaArtikelChargenSelect(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, type As Int16) As String
		Dim sql As New System.Text.StringBuilder()
		sql.Append(getFaArtikelChargeSelect)
		sql.AppendFormat(" WHERE r.Mandant = {0} AND r.Typ = {1} ", man.Id, type)

		sql.AppendFormat("  AND r.Artikelnummer = {0} AND r.AuspraegungId = {1} AND rc.Charge = {2} ",
				Core.Tools.SqlStrings.ToSqlString(artikel),
				auspraegungId,
				Core.Tools.SqlStrings.ToSqlString(charge))
		Return sql.ToString
	End Function

	#End Region

End Class
