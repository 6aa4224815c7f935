' Resolves, for one MDE document, the purchase, sales or stock-movement type behind its MDE
' document type, and derives its stock effect, article release mode and follow-up types from it.
' Initialize must run first. It fetches the MDE type through MdeBelegarten.MdeBelegArt, aligns the
' type's standard code with the document, and fills _abfBelegArt or _lagerbewegungsart, which
' LagerbuchungWirkung then reads. FreigabeModusArtikel and GetFolgeFreigabeMdeBelegarten work only
' from their arguments and do not depend on that state. The follow-up lookup walks a recursive SQL
' query over the property table and resolves each code it finds through the same MdeBelegarten
' cache.
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.Shared
Imports System.Text

''' <summary>
''' The fields stay empty until Initialize runs, and the properties below read them without
''' checking.
''' </summary>
Public Class MdeBelegArtHelper
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    ''' <summary>
    ''' Object returned by MdeBelegarten.MdeBelegArt, whose standard code may be overwritten from
    ''' the document in Initialize.
    ''' </summary>
    Private _mdeBelegArt As MdeBelegart
    ''' <summary>
    ''' Purchase or sales type resolved from the standard code. It stays Nothing for stock movements
    ''' and for codes that resolve to nothing.
    ''' </summary>
    Private _abfBelegArt As Belegart
    ''' <summary>
    ''' Stock movement type, set for IstLagerbewegung types or when the fallback finds that the code
    ''' works as a movement type.
    ''' </summary>
    Private _lagerbewegungsart As Lagerbewegungsart

    ''' <summary>
    ''' On a fresh instance this sets at most one of _abfBelegArt and _lagerbewegungsart. First the
    ''' category flags of the MDE type choose the lookup, then a fallback probes each kind in turn.
    ''' </summary>
    Public Sub Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdeBeleg As MdeBeleg)
        If man Is Nothing Then
            Throw New ArgumentNullException("man")
        End If
        If mdeBeleg Is Nothing Then
            Throw New ArgumentNullException("mdeBeleg")
        End If

        _man = man
        ' Throws for an unknown MDE code. The result comes from Clone of the cached entry, and the
        ' override below is applied to that returned object.
        _mdeBelegArt = MdeBelegarten.MdeBelegArt(man, mdeBeleg.MdeBelegKennzeichen)
        ' When the document carries a code other than the type's default, the document's code and
        ' Belegart become the standard code for every lookup below.
        If _mdeBelegArt.StandardBelegartKennzeichen <> mdeBeleg.Belegkennzeichen Then
            _mdeBelegArt.SetStandardBelegartKennzeichen(mdeBeleg.Belegkennzeichen, mdeBeleg.Belegart)
        End If
        Dim arten As Belegarten
        ' Each category branch requires a non-empty standard code and throws ArgumentNullException
        ' naming it otherwise. Errors from Belegarten.Belegart are not caught here.
        If _mdeBelegArt.IstEKBeleg Then
            arten = New Belegarten
            If String.IsNullOrEmpty(_mdeBelegArt.StandardBelegartKennzeichen) Then
                Throw New ArgumentNullException("StandardBelegartKennzeichen")
            End If
            _abfBelegArt = arten.Belegart(_man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.BestellerfassungEK, _mdeBelegArt.StandardBelegartKennzeichen)
        ElseIf _mdeBelegArt.IstVKBeleg Then
            arten = New Belegarten
            If String.IsNullOrEmpty(_mdeBelegArt.StandardBelegartKennzeichen) Then
                Throw New ArgumentNullException("StandardBelegartKennzeichen")
            End If
            _abfBelegArt = arten.Belegart(_man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.AuftragserfassungVK, _mdeBelegArt.StandardBelegartKennzeichen)
        ElseIf _mdeBelegArt.IstLagerbewegung Then
            ' The movement type is created with the full Belegdatum, time included, while the
            ' fallback below passes only its date part.
            _lagerbewegungsart = New Lagerbewegungsart(man, mdeBeleg.Belegdatum)
            If String.IsNullOrEmpty(_mdeBelegArt.StandardBelegartKennzeichen) Then
                Throw New ArgumentNullException("StandardBelegartKennzeichen")
            End If
            _lagerbewegungsart.Bewegungsart = _mdeBelegArt.StandardBelegartKennzeichen
        ElseIf _mdeBelegArt.IstPPS Then
            If _mdeBelegArt.IstPpsVerladungVK Then
                arten = New Belegarten
                If String.IsNullOrEmpty(_mdeBelegArt.StandardBelegartKennzeichen) Then
                    Throw New ArgumentNullException("StandardBelegartKennzeichen")
                End If
                _abfBelegArt = arten.Belegart(_man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.AuftragserfassungVK, _mdeBelegArt.StandardBelegartKennzeichen)
            End If
        End If

        ' The fallback runs for types whose branch set nothing. It tries the code as purchase
        ' type, then as sales type, then as movement type, and the first that succeeds wins.
        ' Lookup exceptions are swallowed so that the next kind is tried.
        If (Not String.IsNullOrEmpty(_mdeBelegArt.StandardBelegartKennzeichen)) AndAlso _abfBelegArt Is Nothing AndAlso _lagerbewegungsart Is Nothing Then
            arten = New Belegarten
            If _abfBelegArt Is Nothing AndAlso _lagerbewegungsart Is Nothing Then
                Try
                    _abfBelegArt = arten.Belegart(_man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.BestellerfassungEK, _mdeBelegArt.StandardBelegartKennzeichen)
                Catch ex As Exception
                    _abfBelegArt = Nothing
                End Try
            End If
            If _abfBelegArt Is Nothing AndAlso _lagerbewegungsart Is Nothing Then
                Try
                    _abfBelegArt = arten.Belegart(_man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.AuftragserfassungVK, _mdeBelegArt.StandardBelegartKennzeichen)
                Catch ex As Exception
                    _abfBelegArt = Nothing
                End Try
            End If
            If _abfBelegArt Is Nothing AndAlso _lagerbewegungsart Is Nothing Then
                Try
                    ' A movement type is kept only if Bewegungsart reads back exactly the code
                    ' just assigned. Otherwise, or on any exception, both fields remain Nothing.
                    _lagerbewegungsart = New Lagerbewegungsart(_man, mdeBeleg.Belegdatum.Date)
                    _lagerbewegungsart.Bewegungsart = _mdeBelegArt.StandardBelegartKennzeichen
                    If _lagerbewegungsart IsNot Nothing Then
                        If _lagerbewegungsart.Bewegungsart <> _mdeBelegArt.StandardBelegartKennzeichen Then
                            _lagerbewegungsart = Nothing
                        End If
                    End If
                Catch ex As Exception
                    _lagerbewegungsart = Nothing
                End Try
            End If
            arten = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Nothing until Initialize has resolved a purchase or sales type.
    ''' </summary>
    Public ReadOnly Property AbfBelegArt() As Belegart
        Get
            Return _abfBelegArt
        End Get
    End Property

    Public ReadOnly Property BelegArt() As MdeBelegart
        Get
            Return _mdeBelegArt
        End Get
    End Property

    ''' <summary>
    ''' The checks run in order, and a later matching check overwrites lw. With no match, the result
    ''' stays 0.
    ''' </summary>
    Public ReadOnly Property LagerbuchungWirkung() As Integer
        Get
            Dim lw As Integer = 0
            If _mdeBelegArt.IstEKBeleg Or _mdeBelegArt.IstVKBeleg Then lw = _abfBelegArt.LagerbuchungWirkung
            If _mdeBelegArt.IstLagerbewegung Then lw = _lagerbewegungsart.Wirkung
            If _mdeBelegArt.IstPPS Then
                If _mdeBelegArt.IstPpsRueckmeldung Then
                    ' Maps the feedback type of the standard code: 2 gives -1, while 6, 101 and
                    ' 102 give +1. Any other type leaves lw at 0. For example, type 101 yields a
                    ' stock effect of 1.
                    Select Case CInt(MdeBasicFunctions.glPPSRueckmeldungsTyp(_mdeBelegArt.StandardBelegartKennzeichen))
                        Case 2
                            lw = -1
                        Case 6
                            lw = 1
                        Case 101
                            lw = 1
                        Case 102
                            lw = 1
                    End Select
                End If
                ' An IstPpsVerladungVK type takes its effect from the sales type resolved in
                ' Initialize, replacing any value set by the mapping above.
                If _mdeBelegArt.IstPpsVerladungVK Then
                    lw = _abfBelegArt.LagerbuchungWirkung
                End If
            End If
            Return lw
        End Get
    End Property

    ''' <summary>
    ''' Uses the passed type's filter list, not the helper's fields, so it works without Initialize.
    ''' </summary>
    Public Function FreigabeModusArtikel(ByVal artikelItem As belnetor.Shared.Data.ArtikelItem, ByVal auspraegungId As Integer, ByVal mdeBelegart As MdeBelegart) As MdeEnum.MdeFreigabeModusArtikel
        ' Takes the first filter entry whose number pattern and group pattern both match the item.
        ' A blank group in the entry is replaced by the item's own group before matching. Because
        ' And does not short-circuit, both patterns are always built and tested.
        Dim freigabeEinstellungen As belnetor.OfficeLine.Wawi.MDE.MdeFreigabeEinstellungenArtikel = mdeBelegart.SollbelegArtikelFilter.Find(Function(x) New belnetor.Shared.Tools.Wildcard(Renlarex.Core.Tools.ConversionHelper.ToString(x.Artikelnummer)).IsMatch(artikelItem.Artikelnummer) And New belnetor.Shared.Tools.Wildcard(If(Not String.IsNullOrWhiteSpace(Renlarex.Core.Tools.ConversionHelper.ToString(x.Artikelgruppe)), Renlarex.Core.Tools.ConversionHelper.ToString(x.Artikelgruppe), artikelItem.Artikelgruppe)).IsMatch(artikelItem.Artikelgruppe))
        ' An entry applies only when its Mandant is positive. No match, or a Mandant of 0 or
        ' below, gives Freigeben.
        If freigabeEinstellungen IsNot Nothing AndAlso freigabeEinstellungen.Mandant > 0 Then
            Return freigabeEinstellungen.Modus
        End If
        Return MdeEnum.MdeFreigabeModusArtikel.Freigeben 'keine Einstellung vorhanden
    End Function

    ''' <summary>
    ''' Collects every MDE type reachable from the start code through follow-up properties. The key
    ''' is the code as written in the property value, and each value is resolved with
    ''' MdeBelegarten.MdeBelegArt.
    ''' </summary>
    Public Function GetFolgeFreigabeMdeBelegarten(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdeBelegkennzeichen As String) As Dictionary(Of String, MdeBelegart)
        Dim folgeBelegarten As New Dictionary(Of String, MdeBelegart)
        Dim sb As New StringBuilder
        sb.Append("WITH MdeBelegarten (Mandant, Kennzeichen, Bezeichnung, MdeFolgeBelegart, NestedLevel)")
        sb.Append(" AS")
        sb.Append(" (")
        ' Anchor: the follow-up properties 82 and 40082 of the start code itself at level 0, read
        ' for the current mandant and for mandant 0.
        sb.Append(" SELECT e.Mandant, m.Kennzeichen, m.Bezeichnung, e.Wert As MdeFolgeBelegart, 0 As NestedLevel")
        sb.Append(" FROM abaEigenschaften e")
        sb.Append("  INNER Join abaMdeBelegarten m")
        sb.Append("   ON e.Bereich = m.Kennzeichen")
        sb.Append(" WHERE e.Bereich = @Kennzeichen")
        sb.Append("  AND (e.Eigenschaft = 82 Or e.Eigenschaft = 40082)")
        sb.Append("  AND (e.Mandant = @Mandant OR e.Mandant = 0)")
        sb.Append(" UNION ALL")
        ' Recursive step: each MDE type whose code occurs in an already found follow-up value adds
        ' its own follow-up values one level deeper.
        sb.Append(" SELECT e.Mandant, m.Kennzeichen, m.Bezeichnung, e.Wert AS MdeFolgeBelegart, NestedLevel + 1")
        sb.Append(" FROM abaEigenschaften e")
        sb.Append("  INNER JOIN abaMdeBelegarten m")
        sb.Append("   ON e.Bereich = m.Kennzeichen")
        sb.Append("  INNER JOIN MdeBelegarten")
        sb.Append("   ON MdeBelegarten.MdeFolgeBelegart LIKE '%' + m.Kennzeichen + '%'")
        sb.Append(" WHERE (e.Eigenschaft = 82 OR e.Eigenschaft = 40082)")
        sb.Append("  AND (e.Mandant = @Mandant OR e.Mandant = 0)")
        ' A code found inside its own follow-up list (e.g. "WE" in "WE2") or a cycle would recurse
        ' without end, so the depth is bounded.
        sb.Append("  AND (MdeBelegarten.NestedLevel < 10)")
        sb.Append(" )")
        sb.Append(" SELECT Mandant, Kennzeichen, Bezeichnung, MdeFolgeBelegart, NestedLevel")
        sb.Append(" FROM MdeBelegarten")
        ' Rows for the current mandant come before mandant 0 rows, each ordered by depth. Because
        ' only the first entry per code is added, later duplicates are skipped.
        sb.Append(" ORDER BY Mandant DESC, NestedLevel")

        Dim GARRITIXSelect As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), True)
        ' Mandant id and start code are bound as parameters, so neither value is placed in the
        ' query text.
        GARRITIXSelect.AppendInParameter("Mandant", GetType(Int16), man.Id)
        GARRITIXSelect.AppendInParameter("Kennzeichen", GetType(String), mdeBelegkennzeichen)

        Try
            Using rs As Renlarex.OfficeLine.Data.IGenericReader = GARRITIXSelect.ExecuteReader()
                Do While rs.Read

                    Dim istMultiSelection As String = String.Empty
                    ' ';' is checked after ',' and wins when both occur, so a value such as
                    ' 'A,B;C' is split on ';' only.
                    If rs.GetString("MdeFolgeBelegart").Contains(",") = True Then
                        istMultiSelection = ","
                    End If
                    If rs.GetString("MdeFolgeBelegart").Contains(";") = True Then
                        istMultiSelection = ";"
                    End If
                    If Not String.IsNullOrWhiteSpace(istMultiSelection) Then
                        ' Every part has all its spaces removed before lookup, so 'A; B' yields
                        ' 'A' and 'B'. An unsplit value is used exactly as read.
                        Dim gesamt As Short = Renlarex.Core.Tools.Expression.Count(rs.GetString("MdeFolgeBelegart"), istMultiSelection)
                        For i As Int16 = 1 To gesamt
                            Dim folgebelegart As String = Renlarex.Core.Tools.Expression.Parse(rs.GetString("MdeFolgeBelegart"), i, istMultiSelection).Replace(" ", "")
                            If Not folgeBelegarten.ContainsKey(folgebelegart) Then
                                ' MdeBelegArt throws for an unknown code, which ends the whole
                                ' call. Keys keep the spelling from the property value, while the
                                ' lookup itself upper-cases the code.
                                folgeBelegarten.Add(folgebelegart, MdeBelegarten.MdeBelegArt(man, folgebelegart))
                            End If
                        Next
                    Else
                        If Not folgeBelegarten.ContainsKey(rs.GetString("MdeFolgeBelegart")) Then
                            folgeBelegarten.Add(rs.GetString("MdeFolgeBelegart"), MdeBelegarten.MdeBelegArt(man, rs.GetString("MdeFolgeBelegart")))
                        End If
                    End If
                Loop
            End Using
        Catch ex As Exception
            Throw
        End Try

        Return folgeBelegarten
    End Function

End Class
