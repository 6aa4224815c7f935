' Caches article texts and XML import/export flags for one Mandant, keyed by article number. Each
' entry is loaded from the article table on first request and served from the collection after
' that. The four public accessors all go through GetArtikelHelper, which returns the cached item
' when the key is present. Otherwise it runs a single-row query, adds the result and returns it.
' An article number with no matching row raises ArgumentException and nothing is cached, so the
' next request for it queries again.
Imports System.Linq
Imports System.Text
Imports System.Collections.ObjectModel
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools

Public Class ArtikelCache
    Inherits KeyedCollection(Of String, ArtikelXMLHelper)

    Private _man As Mandant
    Public Sub New(ByVal man As Mandant)
        _man = man
    End Sub

    Public Function IsXmlExport(ByVal artikel As String) As Boolean
        Return GetArtikelHelper(_man, artikel).IsXmlExport
    End Function

    Public Function IsXmlImport(ByVal artikel As String) As Boolean
        Return GetArtikelHelper(_man, artikel).IsXmlImport
    End Function

    Public Function Bezeichnung1(ByVal artikel As String) As String
        Return GetArtikelHelper(_man, artikel).Bezeichnung1
    End Function

    Public Function MatchCode(ByVal artikel As String) As String
        Return GetArtikelHelper(_man, artikel).Matchcode
    End Function

    ''' <summary>
    ''' The key is the Artikel field, which GetArtikelHelper sets to the requested string, so a
    ''' later Contains with the same string finds it.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As ArtikelXMLHelper) As String
        Return item.Artikel
    End Function

    Private Function GetArtikelHelper(ByVal man As Mandant, ByVal artikel As String) As ArtikelXMLHelper
        ' The man parameter is used for the query, but callers always pass _man.
        If Me.Contains(artikel) Then Return Me(artikel)

        Dim query As New StringBuilder
        query.Append("SELECT Artikelnummer, Bezeichnung1, Matchcode, USER_ChargeXMLImport, USER_ChargeXMLExport FROM ELBELORArtikel with (readuncommitted) ")
        ' The article number goes through SqlStrings.ToSqlString before it is formatted into the
        ' SQL text, and the filter also restricts to this Mandant's Id.
        query.AppendFormat(" WHERE Mandant = {0} AND Artikelnummer = {1} ", man.Id, SqlStrings.ToSqlString(artikel))
        Using reader = man.MainDevice.GenericConnection.ExecuteReader(query.ToString)
            ' Only the first row is read; any further rows are ignored.
            If reader.Read Then
                Dim item As ArtikelXMLHelper = New ArtikelXMLHelper With {.Artikel = artikel, .IsXmlImport = ConversionHelper.ToBoolean(reader.Item("USER_ChargeXMLImport")), .IsXmlExport = ConversionHelper.ToBoolean(reader.Item("USER_ChargeXMLExport")), .Bezeichnung1 = ConversionHelper.ToString(reader.Item("Bezeichnung1")), .Matchcode = ConversionHelper.ToString(reader.Item("Matchcode"))}
                Me.Add(item)
                Return item
            End If
        End Using
        ' Reached only when the query returned no row; the message is the article number itself.
        Throw New ArgumentException(artikel)
    End Function

End Class
