' Reads single article values for XML output and works out the date range of a lot. Customer
' values come from ELBELORArtikelKunden, keyed by client, customer, article and variant. Article
' values come from ELBELORArtikel, keyed by client and article. Each is one Lookup.GetString call
' given a WHERE condition without the keyword. Some getters replace blank results with defaults or
' split lists. The date range is taken from type 6 feedback first and falls back to goods-input
' dates.
Imports Renlarex
Imports Renlarex.OfficeLine.Engine



''' <summary>
''' Stateless: every shared method runs its own query against the client's connection, so calls can
''' be made in any order.
''' </summary>
Public Class ChargeXMLData
	''' <summary>
	''' Customer-specific article data comes from ELBELORArtikelKunden. The key is client, customer
	''' account, article and variant, so a variant ID that does not match finds nothing.
	''' </summary>
	Public Shared Function GetKundeReferenznummer(man As Mandant, kto As String, artikel As String, auspraegungId As Integer) As String
		' The condition has no WHERE keyword because Lookup.GetString takes only the filter.
		' String values are escaped by ToSqlString; client and variant are numbers put in as they
		' are.
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Kunde = {1} AND Artikelnummer = {2} AND AuspraegungId = {3}",
			man.Id,
			Core.Tools.SqlStrings.ToSqlString(kto),
			Core.Tools.SqlStrings.ToSqlString(artikel),
			auspraegungId)

		Return man.MainDevice.GenericConnection.Lookup.GetString("Referenznummer", "ELBELORArtikelKunden", sql.ToString)
	End Function

	''' <summary>
	''' Same key as the reference number lookup; only the column read differs.
	''' </summary>
	Public Shared Function GetXMLContractNumber(man As Mandant, kto As String, artikel As String, auspraegungId As Integer) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Kunde = {1} AND Artikelnummer = {2} AND AuspraegungId = {3}",
			man.Id,
			Core.Tools.SqlStrings.ToSqlString(kto),
			Core.Tools.SqlStrings.ToSqlString(artikel),
			auspraegungId)

		Return man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLContractNumber", "ELBELORArtikelKunden", sql.ToString)
	End Function

	''' <summary>
	''' Same customer key; reads Bezeichnung1 as the customer's description of the article.
	''' </summary>
	Public Shared Function GetKundeReferenzBezeichnung(man As Mandant, kto As String, artikel As String, auspraegungId As Integer) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Kunde = {1} AND Artikelnummer = {2} AND AuspraegungId = {3}",
			man.Id,
			Core.Tools.SqlStrings.ToSqlString(kto),
			Core.Tools.SqlStrings.ToSqlString(artikel),
			auspraegungId)

		Return man.MainDevice.GenericConnection.Lookup.GetString("Bezeichnung1", "ELBELORArtikelKunden", sql.ToString)
	End Function

	''' <summary>
	''' Keyed by client and article only, so every variant of an article shares one match code.
	''' </summary>
	Public Shared Function GetMatchcode(man As Mandant, artikel As String) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
			man.Id,
			Core.Tools.SqlStrings.ToSqlString(artikel))

		Return man.MainDevice.GenericConnection.Lookup.GetString("Matchcode", "ELBELORArtikel", sql.ToString)
	End Function

	Public Shared Function GetProductClass(man As Mandant, artikel As String) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
			man.Id,
			Core.Tools.SqlStrings.ToSqlString(artikel))

		Dim result As String = man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLProductClass", "ELBELORArtikel", sql.ToString)
		' Null, empty or whitespace-only values become "0", so the caller always gets a non-blank
		' class.
		If String.IsNullOrWhiteSpace(result) Then
			result = "0"
		End If

		Return result
	End Function

	Public Shared Function GetCorporateGroup(man As Mandant, artikel As String) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
			man.Id,
			Core.Tools.SqlStrings.ToSqlString(artikel))

		Dim result As String = man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLCorporateGroup", "ELBELORArtikel", sql.ToString)
		' Both a blank value and "0" become "1"; for example "0" gives "1" and "3" stays "3".
		If String.IsNullOrWhiteSpace(result) = True Or result = "0" Then
			result = "1"
		End If

		Return result

	End Function

	Public Shared Function GetProductSort(man As Mandant, artikel As String) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
			man.Id,
			Core.Tools.SqlStrings.ToSqlString(artikel))

		Return man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLProductSort", "ELBELORArtikel", sql.ToString)
	End Function

	Public Shared Function GetXMLArtikelPictureKey(man As Mandant, artikel As String) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
							man.Id,
							Core.Tools.SqlStrings.ToSqlString(artikel))

		Return man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLPictureKey", "ELBELORArtikel", sql.ToString)
	End Function

	Public Shared Function GetXMLArtikelVideoKey(man As Mandant, artikel As String) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
							man.Id,
							Core.Tools.SqlStrings.ToSqlString(artikel))

		Return man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLVideoKey", "ELBELORArtikel", sql.ToString)
	End Function

	Public Shared Function GetXMLArtikelMultiPictureKeys(man As Mandant, artikel As String) As String()
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
							man.Id,
							Core.Tools.SqlStrings.ToSqlString(artikel))

		Dim keys As String = man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLMultiPictureKeys", "ELBELORArtikel", sql.ToString)
		' Null or empty gives an empty array instead of one empty element. Otherwise the value is
		' split on ';' with empty entries kept: "a;b;" gives {"a","b",""}.
		If String.IsNullOrEmpty(keys) Then
			Return New String() {}
		End If

		Return keys.Split(CChar(";"))
	End Function

	Public Shared Function GetXMLTierart(man As Mandant, artikel As String) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
							man.Id,
							Core.Tools.SqlStrings.ToSqlString(artikel))

		Return man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLTierart", "ELBELORArtikel", sql.ToString)
	End Function

	Public Shared Function GetXMLTeilstueck(man As Mandant, artikel As String) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
							man.Id,
							Core.Tools.SqlStrings.ToSqlString(artikel))

		Return man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLTeilstueck", "ELBELORArtikel", sql.ToString)
	End Function

	Public Shared Function GetXMLTeilstueckTierart(man As Mandant, artikel As String) As String
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
							man.Id,
							Core.Tools.SqlStrings.ToSqlString(artikel))

		Return man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLTeilstueckTierart", "ELBELORArtikel", sql.ToString)
	End Function

	Public Shared Function GetXMLTeilstueckBezeichnung(man As Mandant, artikel As String) As String
		' Any exception from the lookup is swallowed and String.Empty is returned in its place.
		Try
			Dim sql As New System.Text.StringBuilder
			sql.AppendFormat(" Mandant = {0} AND Artikelnummer = {1}",
							man.Id,
							Core.Tools.SqlStrings.ToSqlString(artikel))

			Return man.MainDevice.GenericConnection.Lookup.GetString("USER_XMLTeilstueckBezeichnung", "ELBELORArtikel", sql.ToString)
		Catch
		End Try

		Return String.Empty
	End Function

	''' <summary>
	''' min = True gives the earliest DatumZeitStart, and min = False gives the latest
	''' DatumZeitEnde, of the lot's type 6 feedback.
	''' </summary>
	Public Shared Function GetMinMaxFmRmDateStartEnde(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, min As Boolean) As DateTime
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat("SELECT {0} resultDate ", IIf(min, "MIN(r.DatumZeitStart)", "MAX(r.DatumZeitEnde)"))
		sql.Append(" from KHKPPSRueckmeldungen r with (readuncommitted) ")
		sql.Append(" inner join KHKPPSRueckmeldungenChargen rc with (readuncommitted) ")
		sql.Append(" 	on r.Mandant = rc.Mandant ")
		sql.Append(" 	and r.RueckmeldungID = rc.RueckmeldungID ")
		sql.AppendFormat(" WHERE r.Mandant = {0} AND r.Typ = {1} ", man.Id, CShort(6))
		sql.AppendFormat(" AND r.Artikelnummer = {0} AND r.AuspraegungId = {1} AND rc.Charge = {2}",
				Core.Tools.SqlStrings.ToSqlString(artikel),
				auspraegungId,
				Core.Tools.SqlStrings.ToSqlString(charge))

		Using reader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
			If reader.Read Then
				Dim result As DateTime = Core.Tools.ConversionHelper.ToDateTime(reader("resultDate"))
				' A value equal to the converted Date.MinValue counts as no feedback data, and the
				' goods-input table is asked instead.
				If result <> Core.Tools.ConversionHelper.ToDateTime(Date.MinValue) Then
					Return result
				End If
			End If
		End Using

		Return getMinMaxWareneinsatzDateStartEnde(man, artikel, auspraegungId, charge, min)
	End Function

	''' <summary>
	''' Filters on the consuming lot, as getWEChargenSelect does, and takes MIN or MAX over the
	''' single column cwe.Datum for both directions.
	''' </summary>
	Private Shared Function getMinMaxWareneinsatzDateStartEnde(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, min As Boolean) As DateTime
		Dim sql As New System.Text.StringBuilder
		sql.AppendFormat("SELECT {0} resultDate ", IIf(min, "MIN(cwe.Datum)", "MAX(cwe.Datum)"))
		sql.Append(" from dalnoViaWareneinsatz cwe with (readuncommitted) ")
		sql.AppendFormat(" WHERE cwe.Mandant = {0} ", man.Id)
		sql.AppendFormat(" AND cwe.Artikelnummer = {0} AND cwe.AuspraegungId = {1} AND cwe.Charge = {2}",
			Core.Tools.SqlStrings.ToSqlString(artikel),
			auspraegungId,
			Core.Tools.SqlStrings.ToSqlString(charge))

		Using reader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
			' The converted aggregate is returned as it is; no further fallback follows.
			If reader.Read Then
				Return Core.Tools.ConversionHelper.ToDateTime(reader("resultDate"))
			End If
		End Using
	End Function
End Class
