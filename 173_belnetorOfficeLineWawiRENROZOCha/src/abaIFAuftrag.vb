' Builds in memory, for one production order, an EK document holding the finished article and, on
' request, a second document whose single position collects the order's components with their
' quantities. Init resolves the order's IF document ID, takes a multi-user semaphore and fills the
' EK position from the order header row, then calls FillStueckliste. FillStueckliste reads the
' order's stored component rows and either adds each stock-kept row via AddStckToColl or expands
' it through Stueckliste, which recurses into nested bills of material and multiplies quantity
' factors on the way down. AddStckToColl merges repeated article/variant pairs, scales by the main
' base quantity and can attach an active batch. Init sets the fields that every later step reads,
' so it must run first. abaPpsAuftraege's InitFAWareneinsatz only returns True, and its
' Add2WareneinsatzCharge always throws.
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Erweiterungen

Imports Sein = Renlarex.Core.Tools.Info
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Data.Devices
Imports Renlarex.OfficeLine.Wawi.Basic
''' <summary>
''' Holds the state of one Init run: the EK document and its single position, the optional component
''' document and position, and the main article data that component quantities are scaled by.
''' </summary>
Public Class abaIFAuftrag
    Private Const _modulname As String = "abaIFAuftrag"
    Public WithEvents Msg As Message
    ''' <summary>
    ''' Init sets _man and _mandant to the same object. AddStckToColl reads _man, while ManId and
    ''' Stueckliste read _mandant.
    ''' </summary>
    Private _man As Mandant
    Private _mandant As Mandant
    ''' <summary>
    ''' This starts as an empty collection, but AddStckToColl rebinds it to _vkPos.Stueckliste, so
    ''' additions land in that position's list.
    ''' </summary>
    Private _stuecklisten As BelegStuecklisteCollection = New BelegStuecklisteCollection()
    Private _semaphoreErfassungLager As Renlarex.Core.MultiUser.Semaphore

    ''' <summary>
    ''' The main article and variant taken from the order header row restrict FillStueckliste's
    ''' query to that product.
    ''' </summary>
    Private _hauptArtikelnummer As String = String.Empty
    Private _hauptAuspraegungID As Integer
    Private _belID As Integer
    Private _ekBeleg As Beleg
    Private _pos As BelegPosition
    Private _vkBeleg As Beleg
    Private _vkPos As BelegPosition
    Private _hauptMenge As Decimal
    Private _hauptLagerfuehrung As Boolean
    Private _hatLagerplatz As Boolean

    ''' <summary>
    ''' Initialisiert Wareneinsatz (EK-Beleg) und verarbeitete Menge (VK-Beleg)
    ''' </summary>
    Public Function Init(ByVal man As Mandant,
                         ByVal faBelID As Integer,
                         ByVal mitStuecklisten As Boolean,
                         ByVal mitUnterbaugruppen As Boolean,
                         ByVal chargenpflichtEK As Boolean,
                         arbeitsplatz As String,
                         herstellungsdatum As Date,
                         ByRef errors As ApplicationStateInfo) As Boolean
        ' Prozedur  : Initialisierung der Materialliste zu einem Fertigungsauftrag

        Try
            If Not man Is Nothing Then
                If Not Sein.IsNullOrEmpty(faBelID) Then
                    _man = man
                    _mandant = man
                    If errors Is Nothing Then errors = New ApplicationStateInfo()

                    ' The faBelID argument keys the row in abaPalettenFertigungsAuftraege, and its
                    ' IFBelID column becomes _belID, which both order queries filter on.
                    Dim whereString As String = " Mandant = " & man.Id
                    whereString = whereString & " AND BelID = " & faBelID
                    _belID = ConversionHelper.ToInt32(man.MainDevice.Lookup.GetValue("IFBelID", "abaPalettenFertigungsAuftraege", whereString))

                    _hatLagerplatz = Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(Renlarex.Licensing.OfficeLine.LicenseOptionsWawi.UseLagerplatzdaten)

                    ' If the lock cannot be taken, Init leaves before creating any document and
                    ' returns False without appending to errors.
                    If (Not Bfct.LockSemaphore(_mandant, _semaphoreErfassungLager, "Buchungserfassung Lager", "", , True)) Then
                        Exit Function
                    End If

                    Msg = New Message()
                    ' The EK document is created in Schnelleinbuchung mode with SetHandles off.
                    ' Its document type is the first entry that Expression.Parse takes from the
                    ' filtered Belegarten list, and it is dated with the integration's AppDate and
                    ' ManJahr.
                    _ekBeleg = New Beleg(_mandant, Erfassungsart.Schnelleinbuchung)
                    Dim ba As Belegarten = New Belegarten()
                    _ekBeleg.SetHandles = False
                    Dim belegart = Expression.Parse(Belegarten.BelegartenList(_mandant, Erfassungsart.Schnelleinbuchung, "Gleichgewichtsstatistik=2", False, False, "XXX"), 1)
                    _ekBeleg.Initialize(belegart, belnetor.OfficeLine.Integration.BasicFunctions.AppDate, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)
                    _ekBeleg.A0Konto = "XXX"

                    ' Reads the order header joined with article master and variant data for
                    ' average cost and the stock-keeping flag. Only the first row is used.
                    Dim sql As String = _
                        "SELECT KHKIFAuftraege.Artikelnummer, " & _
                        " KHKIFAuftraege.AuspraegungID, " & _
                        " MittlererEK, MengeBasis, " & _
                        " MengeBasisEinheit, KHKIFAuftraege.Bezeichnung1, " & _
                        " Lagerfuehrung " & _
                        " FROM KHKIFAuftraege WITH(Readuncommitted) " & _
                        " INNER JOIN ELBELORArtikel WITH(Readuncommitted) " & _
                        " ON (KHKIFAuftraege.Mandant = ELBELORArtikel.Mandant AND " & _
                        " KHKIFAuftraege.Artikelnummer = ELBELORArtikel.Artikelnummer) " & _
                        " INNER JOIN ELBELORArtikelVarianten WITH(Readuncommitted) " & _
                        " ON (KHKIFAuftraege.Mandant = ELBELORArtikelVarianten.Mandant AND " & _
                        " KHKIFAuftraege.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer AND " & _
                        " KHKIFAuftraege.AuspraegungID = ELBELORArtikelVarianten.AuspraegungID) " & _
                        " WHERE BelId= " & _belID & _
                        " AND KHKIFAuftraege.Mandant = " & ManId()

                    Dim rs As IGenericRecordset = _mandant.MainDevice.GenericConnection.OpenRecordset(sql, True)
                    ' With no header row, error 5006 is appended and Init returns False, so no
                    ' component list is built.
                    If Not rs.EOF Then
                        _hauptArtikelnummer = ConversionHelper.ToString(rs("Artikelnummer"))
                        _hauptAuspraegungID = ConversionHelper.ToInt32(rs("AuspraegungID"))
                        _hauptMenge = ConversionHelper.ToDecimal(rs("MengeBasis"))
                        _hauptLagerfuehrung = ConversionHelper.ToBoolean(rs("Lagerfuehrung"))

                        _pos = New BelegPosition(_ekBeleg)
                        _pos.SetArtikel(ConversionHelper.ToString(rs("Artikelnummer")), ConversionHelper.ToInt32(rs("AuspraegungID")))
                        _pos.Menge = ConversionHelper.ToDecimal(rs("MengeBasis")) ' wg. Neubewertung
                        _pos.MengeBasis = _pos.Menge
                        _pos.Einzelpreis = ConversionHelper.ToDecimal(rs("MittlererEK"))
                        _pos.SetLagerplatzzuordnung(True)

                        ' SetLagerplatzzuordnung(True) fills _pos.Lagerplatz. When there is
                        ' exactly one slot, it receives the whole quantity. With several slots,
                        ' their quantities are left as assigned.
                        If Not _pos.Lagerplatz Is Nothing AndAlso _pos.Lagerplatz.Count >= 1 Then
                            If _pos.Lagerplatz.Count = 1 Then
                                With _pos.Lagerplatz(0)
                                    .Menge = _pos.Menge
                                    .MengeBasis = _pos.MengeBasis
                                End With
                            End If

                            'Bestand pro Lagerplatz
                            For Each lpos As LagerPosition In _pos.Lagerplatz
                                ' Stock is looked up only for slots with a positive PlatzHandle.
                                ' It is converted with UmrechnungsfaktorLagerME and rounded to
                                ' MengeBasisNks decimals.
                                If lpos.PlatzHandle > 0 Then
                                    Dim bestand As Decimal = Renlarex.OfficeLine.Wawi.LagerEngine.BasicFunctions.GetArtikelLagerplatzBestand(_mandant, ConversionHelper.ToString(rs("Artikelnummer")), ConversionHelper.ToInt32(rs("AuspraegungID")), lpos.PlatzHandle)
                                    lpos.Bestand = ArtikelMengen.Transform(bestand, _pos.UmrechnungsfaktorLagerME, True, _pos.MengeBasisNks, 0)
                                End If
                            Next
                        End If

                        _pos.Mengenart = ArtikelMengenart.Basismengeneinheit
                        _pos.Mengeneinheit = _pos.BasisMengeneinheit
                        _pos.MengeHandelNks = _pos.MengeBasisNks
                        _pos.UmrechnungsfaktorHandelME = 1

                    Else
                        errors.AppendError(5006, Renlarex.Core.Tools.StringHelper.ReplaceParameters(basNLSConst.LoadResString(1025), "Object", _modulname))
                        Exit Function
                    End If
                    rs.Close()
                    rs.Dispose()

                    ' Without mitStuecklisten, _vkBeleg and _vkPos stay Nothing and no components
                    ' are read, yet Init still returns True.
                    If mitStuecklisten Then
                        _vkBeleg = New Beleg(_mandant, CType(4000, Erfassungsart))
                        _vkBeleg.SetHandles = False
                        Dim vkbelegart = Expression.Parse(Belegarten.BelegartenList(_mandant, CType(4000, Erfassungsart), "Gleichgewichtsstatistik=2", False, False, "XXX"), 1)
                        _vkBeleg.Initialize(vkbelegart, belnetor.OfficeLine.Integration.BasicFunctions.AppDate, belnetor.OfficeLine.Integration.BasicFunctions.ManJahr)

                        ' _vkPos is the one position whose Stueckliste receives every component
                        ' found by FillStueckliste and Stueckliste.
                        _vkPos = New BelegPosition(_vkBeleg)
                        FillStueckliste(_mandant, arbeitsplatz, herstellungsdatum, mitUnterbaugruppen, chargenpflichtEK)
                    End If
                    Init = True
                End If
            End If
        Catch ex As Exception
            ' Any failure is rethrown as an OfficeLineException whose text is the message and the
            ' stack trace joined by a colon.
            Throw New OfficeLineException($"{ex.Message}:{ex.StackTrace}")
        End Try
    End Function

    Public Sub Add2WareneinsatzCharge(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, arbeitsplatz As String, bemerkungen As String)

    End Sub


    ''' <summary>
    ''' Füllt die Material Stückliste für einen Fertigungsauftrag
    ''' </summary>
    ''' <param name="man">Mandant-Object</param>
    ''' <param name="mitUnterbaugruppen"> Mit Unterbaugruppen</param>
    Private Sub FillStueckliste(ByVal man As Mandant, arbeitsplatz As String, herstellungsdatum As Date, ByVal mitUnterbaugruppen As Boolean, chargenpflichtEK As Boolean)
        ' Procedure : FillStueckliste

        Dim rs As IGenericRecordset = Nothing
        Dim condition As String
        Dim sql As String
        ' The filter selects the stored component rows of this order (_belID) for the main article
        ' and variant, with every joined table scoped to the same client.
        condition = " KHKIFAuftraege.Artikelnummer=" & Renlarex.Core.Tools.SqlStrings.ToSqlString(_hauptArtikelnummer) & _
            " AND KHKIFAuftraegeStuecklisten.BelId=" & _belID & _
            " AND KHKIFAuftraegeStuecklisten.Mandant=" & man.Id & _
            " AND ELBELORArtikelVarianten.Mandant=" & man.Id & _
            " AND KHKIFAuftraege.AuspraegungID=" & _hauptAuspraegungID & _
            " AND ELBELORArtikel.Mandant = " & man.Id

        ' The selected column names, including MengeBasisEinheit, LagerBestand and
        ' Wiederbeschaffungszeit, are the ones AddStckToColl reads from the recordset row it is
        ' handed.
        sql = "SELECT KHKIFAuftraegeStuecklisten.Artikelnummer, KHKIFAuftraegeStuecklisten.AuspraegungID, KHKIFAuftraegeStuecklisten.MengeBasis, KHKIFAuftraegeStuecklisten.MengeBasisEinheit, KHKIFAuftraegeStuecklisten.MengeFaktor, KHKIFAuftraegeStuecklisten.BelID, ELBELORArtikelVarianten.Lagerbestand, ELBELORArtikelVarianten.Wiederbeschaffungszeit, ELBELORArtikel.Bezeichnung1,ELBELORArtikel.StuecklistenTyp ,ELBELORArtikel.Lagerfuehrung "
        sql = sql & " FROM KHKIFAuftraege WITH(ReadUncommitted) INNER JOIN (KHKIFAuftraegeStuecklisten WITH(ReadUncommitted) INNER JOIN ELBELORArtikel WITH(ReadUncommitted) ON KHKIFAuftraegeStuecklisten.Artikelnummer = ELBELORArtikel.Artikelnummer) ON (KHKIFAuftraege.BelID = KHKIFAuftraegeStuecklisten.BelID) AND (KHKIFAuftraege.Mandant = ELBELORArtikel.Mandant)"
        sql = sql & " INNER JOIN ELBELORArtikelVarianten WITH(ReadUncommitted) ON (KHKIFAuftraegeStuecklisten.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer) AND (KHKIFAuftraegeStuecklisten.AuspraegungID = ELBELORArtikelVarianten.AuspraegungID)"
        ' Components are visited in Sortierung order, which is also the order in which new
        ' elements are appended to the list.
        sql = sql & " WHERE " & condition & " ORDER BY KHKIFAuftraegeStuecklisten.Sortierung "


        rs = man.MainDevice.GenericConnection.OpenRecordset(sql, True)

        While Not rs.EOF
            ' For rows with a type below 2, only stock-kept rows are added, using the row's
            ' MengeFaktor directly. For other types the row itself is not added; its own bill of
            ' material is expanded with MengeFaktor as the starting factor.
            If ConversionHelper.ToInt16(rs("Stuecklistentyp")) < 2 Then ' Schnelleinbucher => kein dynamischer Stücklistentyp (3)
                If ConversionHelper.ToBoolean(rs("Lagerfuehrung")) Then
                    AddStckToColl(rs, ConversionHelper.ToString(rs("Artikelnummer")), ConversionHelper.ToInt32(rs("AuspraegungID")), ConversionHelper.ToDecimal(rs("MengeFaktor")), arbeitsplatz, herstellungsdatum, chargenpflichtEK)
                End If
            Else
                Stueckliste(ConversionHelper.ToString(rs("Artikelnummer")), ConversionHelper.ToDecimal(rs("MengeFaktor")), arbeitsplatz, herstellungsdatum, chargenpflichtEK)
            End If
            rs.MoveNext()
        End While
        rs.Close()
        rs.Dispose()

    End Sub

    ''' <summary>
    ''' Expands an article's bill of material from the article master tables rather than from the
    ''' order. Each child's factor is mengeFakHaupt times its Menge.
    ''' </summary>
    Private Sub Stueckliste(ByVal artikel As String, ByVal mengeFakHaupt As Decimal, ByVal arbeitsplatz As String, herstellungsdatum As Date, ByVal chargenpflichtEK As Boolean)
        ' Procedure : Stueckliste
        ' Side Effects : Öffnet einen Recordset ...

        Dim rs As IGenericRecordset = Nothing
        Dim sql As New System.Text.StringBuilder()

        sql.Append("SELECT ELBELORArtikelStueckliste.Menge")
        sql.Append(", ELBELORArtikelStueckliste.Element")
        sql.Append(", ELBELORArtikelStueckliste.AuspraegungID AS Auspr")
        sql.Append(", ELBELORArtikel.Stuecklistentyp")
        sql.Append(", ELBELORArtikelVarianten.Lagerbestand")
        sql.Append(", ELBELORArtikel.Bezeichnung1")
        sql.Append(", ELBELORArtikelStueckliste.Stueckliste")
        ' The alias gives this query the MengeBasisEinheit column name that AddStckToColl expects,
        ' and Lagerbestand matches LagerBestand by the recordset's name lookup.
        sql.Append(", ELBELORArtikel.Basismengeneinheit AS MengeBasisEinheit")
        sql.Append(", ELBELORArtikelVarianten.Wiederbeschaffungszeit")
        sql.Append(", ELBELORArtikel.Lagerfuehrung")
        sql.Append(" FROM ELBELORArtikelStueckliste WITH(ReadUncommitted)")
        sql.Append("  INNER JOIN ELBELORArtikel WITH(ReadUncommitted)")
        sql.Append("   ON ELBELORArtikelStueckliste.Mandant = ELBELORArtikel.Mandant")
        sql.Append("   AND ELBELORArtikelStueckliste.Element = ELBELORArtikel.Artikelnummer")
        sql.Append("  INNER JOIN ELBELORArtikelVarianten WITH(ReadUncommitted)")
        sql.Append("   ON ELBELORArtikelStueckliste.Mandant = ELBELORArtikelVarianten.Mandant")
        sql.Append("   AND ELBELORArtikelStueckliste.AuspraegungID = ELBELORArtikelVarianten.AuspraegungID")
        sql.Append("   AND ELBELORArtikelStueckliste.Element = ELBELORArtikelVarianten.Artikelnummer")
        sql.AppendFormat(" WHERE ELBELORArtikel.Mandant = {0}", ManId())
        sql.AppendFormat(" AND Stueckliste = {0}", Renlarex.Core.Tools.SqlStrings.ToSqlString(artikel))
        sql.Append(" ORDER BY Sortierung")

        rs = _mandant.MainDevice.GenericConnection.OpenRecordset(sql.ToString(), True)

        While Not rs.EOF
            ' A type-2 child is first expanded recursively and then, like any other child, added
            ' itself if it is stock-kept. Example: mengeFakHaupt 2 and child Menge 3 give factor
            ' 6, and a grandchild with Menge 0.5 then gets factor 3.
            If ConversionHelper.ToInt16(rs("Stuecklistentyp")) = 2 Then ' Schnelleinbucher
                ' Rekursion
                Stueckliste(ConversionHelper.ToString(rs("Element")), mengeFakHaupt * ConversionHelper.ToDecimal(rs("Menge")), arbeitsplatz, herstellungsdatum, chargenpflichtEK)
            End If
            If ConversionHelper.ToBoolean(rs("Lagerfuehrung")) Then
                AddStckToColl(rs, ConversionHelper.ToString(rs("Element")), ConversionHelper.ToInt32(rs("Auspr")), mengeFakHaupt * ConversionHelper.ToDecimal(rs("Menge")), arbeitsplatz, herstellungsdatum, chargenpflichtEK)
            End If
            rs.MoveNext()
        End While

        rs.Close()
        rs.Dispose()

    End Sub

    ''' <summary>
    ''' Adds one component to _vkPos's list or merges it into an existing entry, fills its storage
    ''' slots and optionally a batch. Callers must ensure _vkPos exists, which Init guarantees only
    ''' when mitStuecklisten is set.
    ''' </summary>
    Private Sub AddStckToColl(ByRef rs As IGenericRecordset, ByVal artikel As String, ByVal auspr As Integer, ByVal mengeFaktor As Decimal, ByVal arbeitsplatz As String, herstellungsdatum As Date, ByVal chargenpflichtEK As Boolean)
        Dim element As New BelegStueckliste

        _stuecklisten = _vkPos.Stueckliste

        ' Allenfalls bestehendes Stuecklistenelement 
        ' mit derselben Artikelnummer und AuspraegungID kennzeichnen
        Dim gefunden As Boolean
        ' The same article and variant reached through several paths is summed into one element.
        ' Example: an existing factor of 0.5 plus 0.25 gives 0.75, and with _pos.MengeBasis 200
        ' the base quantity becomes 150.
        For Each element In _stuecklisten
            If element.Artikelnummer = artikel And element.AuspraegungsHandle = auspr Then
                element.MengeFaktor = element.MengeFaktor + mengeFaktor
                element.MengeBasis = element.MengeFaktor * _pos.MengeBasis
                gefunden = True
                Exit For
            End If
        Next
        If Not gefunden Then
            ' A new element gets its price from the variant's MittlererEK, which defaults to 0
            ' when absent. Roherloes carries the row's stock level and Kontocode carries the
            ' replenishment time.
            element = _vkPos.InitializeStuecklistenelement(artikel, auspr, mengeFaktor)
            element.MengeBasis = mengeFaktor * _pos.MengeBasis
            element.Einzelpreis = ConversionHelper.ToDecimal(_man.MainDevice.Lookup.GetValue("MittlererEK", "ELBELORArtikelVarianten WITH(ReadUncommitted)", "Mandant = " & _man.Id & " AND Artikelnummer = " & Renlarex.Core.Tools.SqlStrings.ToSqlString(artikel) & " AND AuspraegungID = " & auspr, 0))
            element.MengeneinheitBasis = ConversionHelper.ToString(rs("MengeBasisEinheit"))
            element.Roherloes = ConversionHelper.ToDecimal(rs("LagerBestand"))
            element.Kontocode = ConversionHelper.ToInt16(rs("Wiederbeschaffungszeit"))
            _stuecklisten.Add(element)
        End If

        ' Lagerplatzzuordnung
        If element.HatLagerplatzzuordnung Then
            element.SetLagerplatzzuordnung()
        Else
            If element.Lagerplatz.Count = 1 Then
                element.Lagerplatz(0).MengeBasis = element.MengeBasis
                element.Lagerplatz(0).Menge = element.MengeBasis
            End If
        End If

        ' A batch is sought only when a workplace is given and ChargenPflicht passes
        ' BitOperations.IsTrue for 2, or for 1 when chargenpflichtEK is set.
        If Not Sein.IsNullOrEmpty(arbeitsplatz) Then
            If ((BitOperations.IsTrue(element.ChargenPflicht, 2)) Or ((chargenpflichtEK And BitOperations.IsTrue(element.ChargenPflicht, 1)))) Then
                Dim charge As String = String.Empty
                'Eigene Charge holen
                charge = BasicFunctions.GetAktiveCharge(_man, element.Artikelnummer, element.AuspraegungsHandle, arbeitsplatz, DateTime.FromOADate(0), herstellungsdatum)
                'Wenn keine passende Charge gefunden wurde,
                'gibt es keine Buchung, daher brauchen auch 
                'die Lagerplatze nicht ausgefüllt werden
                If ((Sein.IsNullOrEmpty(charge))) Then
                    ' With no active batch the method returns at this point, leaving the element
                    ' in the list but with no batch entry on its slots.
                    Return
                End If
                'Lagerplatze ausfüllen
                If Not element.Lagerplatz Is Nothing Then
                    ' Only the first slot receives the batch, for the element's full base
                    ' quantity. A new ChargenEintragCollection replaces any entry set by an
                    ' earlier merge call.
                    If element.Lagerplatz.Count > 0 Then
                        Dim lagerplatz As LagerPosition = element.Lagerplatz(0)
                        lagerplatz.ChargenCollection = New ChargenEintragCollection()
                        Dim ce As New ChargenEintrag()
                        lagerplatz.ChargenCollection.Add(ce)
                        ce.Charge = charge
                        ce.Menge = element.MengeBasis
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' If reading _mandant.Id fails, for example before Init has set _mandant, On Error Resume Next
    ''' skips past the Return and the function yields the Int16 default of 0.
    ''' </summary>
    Private Function ManId() As Int16
        On Error Resume Next
        Return _mandant.Id
    End Function

End Class

Public Class abaPpsAuftraege

    Private Const _modulname As String = "abaPpsAuftraege"
    Private _wePos As Dictionary(Of String, Object)

    ''' <summary>
    ''' Returns True without using any argument.
    ''' </summary>
    Public Function InitFAWareneinsatz(man As Mandant, faid As Integer, mitUnterbaugruppen As Boolean, ByRef errors As ApplicationStateInfo) As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Always throws an OfficeLineException, so this method never returns a value.
    ''' </summary>
    Public Function Add2WareneinsatzCharge(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, arbeitsplatz As String, herstellungsdatum As DateTime, chargenpflichtEK As Boolean, bemerkungen As String, ByRef errors As ApplicationStateInfo) As Boolean

        Throw New OfficeLineException("USE RENROZO.New Methods")

    End Function


End Class
