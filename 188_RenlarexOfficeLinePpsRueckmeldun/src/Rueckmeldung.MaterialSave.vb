' Saves the material side of a production feedback and prepares its stock booking.
' LagerplatzzuordnungSave replaces the saved storage-place, serial-number and batch rows of the
' current feedback and batch with the entries held in memory, either per split position or from
' the flat place list. SaveRueckmeldungArtikelentnahme and SaveRueckmeldungVerschnitt check the
' document and article, then call ArtikelDetailsReadIn first, because it fills MitLagerfuehrung,
' the decimal places and the article's default place that the later steps depend on. They then
' pick a storage place, build a one-entry place list if none exists, book stock and compute the
' unit and total price. All methods share the partial class's properties, such as
' LagerplatzHandle, Lagerplaetze, Menge and MengeGut, and change them in place.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag

Partial Public Class Rueckmeldung

    '----------------------------------------------------------------------------------------
    ' Eigenschaften/Membervariablen
    '----------------------------------------------------------------------------------------
#Region "Private"
#End Region

    '----------------------------------------------------------------------------------------
    ' Methoden
    '----------------------------------------------------------------------------------------
#Region "Methoden"

    '----------------------------------------------------------------------------------------
    ' Einlagerungen aus der verwendeten Klasse übernehmen und aufgelöst als Positionsliste ablegen
    '----------------------------------------------------------------------------------------
    Private Function LagerplatzzuordnungSave() As Boolean

        'Nur Lagerzugang
        If RueckmeldungTyp = 1 Then
            ' The method returns before any DELETE runs, so for this type rows saved earlier for
            ' the feedback are left as they are.
            Return True
        End If

        ' This one filter limits all three deletes to the current client, feedback and batch, so
        ' RueckmeldungsHandle and BatchHandle must already be set when the method is called.
        Dim fromWhere As String = " WHERE Mandant = " & _mandant.Id & _
                                  " AND RueckmeldungID = " & RueckmeldungsHandle & _
                                  " AND BatchID = " & BatchHandle


        Dim mitSplit As Boolean
        ' The split branch is taken only when Split exists and has at least one position. An empty
        ' split falls back to the flat Lagerplaetze list, and AndAlso keeps Positionen from being
        ' read on a null Split.
        mitSplit = (Split IsNot Nothing AndAlso Split.Positionen.Count > 0)

        ' Lagerzuordnungen erst einmal löschen
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery("DELETE FROM" & _
                                                              " ELBELORPpsRueckmeldungenLager" & fromWhere)

        ' Deleting before inserting turns every save into a full replacement, so saving twice with
        ' the same lists leaves one set of rows rather than duplicates.
        _mandant.MainDevice.GenericConnection.ExecuteNonQuery("DELETE FROM" & _
                                                              " ELBELORPpsRueckmeldungenSerienNr" & fromWhere)

        _mandant.MainDevice.GenericConnection.ExecuteNonQuery("DELETE FROM" & _
                                                              " ELBELORPpsRueckmeldungenChargen" & fromWhere)


        ' Werte übernehmen
        If mitSplit Then

            ' Each split position writes its own rows tagged with its SplitIndex, so the same
            ' place can appear once for each split.
            For Each splitPos As SplitPosition In Split.Positionen.Values

                If splitPos.Lagerplaetze IsNot Nothing Then

                    ' A split position whose Lagerplaetze is Nothing writes no rows at all for
                    ' that split.
                    For Each lagerpos As LagerPosition In splitPos.Lagerplaetze

                        ' Ist ein Platz ausgewählt ???
                        If lagerpos.Menge <> 0 And lagerpos.PlatzHandle <> 0 Then

                            ' A place row is written only when both quantity and place are
                            ' non-zero. For example, Menge 5 with PlatzHandle 0 writes no place
                            ' row, yet the serial and batch entries below are still written, with
                            ' PlatzID 0.
                            Dim cmdInsert As IGenericCommand = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand( _
                                "INSERT INTO ELBELORPpsRueckmeldungenLager" & _
                                " (RueckmeldungID, BatchID, PlatzID, Mandant, LagerbuchungID, Menge, KZBestandBuchen, MengeLPGebucht, SplitIndex)" & _
                                " VALUES (@rueckmeldungId, @batchId, @platzId, @mandantId, @lagerbuchungId, @menge, @kzBestandBuchen, @mengeLpGebucht, @splitIndex)")
                            With cmdInsert
                                ' The parameter names must match the @ placeholders in the
                                ' statement; the type given with each value decides how it is
                                ' bound.
                                .AppendInParameter("rueckmeldungId", GetType(Integer), RueckmeldungsHandle)
                                .AppendInParameter("batchId", GetType(Integer), BatchHandle)
                                .AppendInParameter("platzId", GetType(Integer), lagerpos.PlatzHandle)
                                .AppendInParameter("mandantId", GetType(Short), _mandant.Id)
                                .AppendInParameter("lagerbuchungId", GetType(Integer), lagerpos.LagerbuchungHandle)
                                .AppendInParameter("menge", GetType(Decimal), lagerpos.Menge)
                                ' ToDBBoolean turns the Boolean flag into the Short value stored
                                ' in the KZBestandBuchen column.
                                .AppendInParameter("kzBestandBuchen", GetType(Short), Core.Tools.ConversionHelper.ToDBBoolean(lagerpos.BestandBuchen))
                                ' MengeLPGebucht starts at 0 on every insert.
                                .AppendInParameter("mengeLpGebucht", GetType(Decimal), 0D)
                                .AppendInParameter("splitIndex", GetType(Short), splitPos.SplitIndex)
                            End With
                            cmdInsert.ExecuteNonQuery()
                        End If

                        ' Seriennummern zuweisen
                        If lagerpos.SeriennummernEintraege IsNot Nothing Then

                            ' Serial entries are inserted whatever the place quantity is, one row
                            ' per entry. Each row also carries the production document handle and
                            ' the project number of the feedback.
                            For Each eintrag As SeriennummernEintrag In lagerpos.SeriennummernEintraege

                                Dim cmdIns As IGenericCommand = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand( _
                                    "INSERT INTO ELBELORPpsRueckmeldungenSerienNr" & _
                                    " (Mandant, RueckmeldungID, BatchID, PlatzID, Seriennummer, BelIDFa, Projekt, SplitIndex, KZBestandBuchen)" & _
                                    " VALUES (@mandantId, @rueckmeldungId, @batchId, @platzId, @seriennummer, @belegIdFa, @projekt, @splitIndex, @kzBestandBuchen)")
                                With cmdIns
                                    .AppendInParameter("mandantId", GetType(Short), _mandant.Id)
                                    .AppendInParameter("rueckmeldungId", GetType(Integer), RueckmeldungsHandle)
                                    .AppendInParameter("batchId", GetType(Integer), BatchHandle)
                                    .AppendInParameter("platzId", GetType(Integer), lagerpos.PlatzHandle)
                                    .AppendInParameter("seriennummer", GetType(String), eintrag.Seriennummer)
                                    .AppendInParameter("belegIdFa", GetType(Integer), BelegHandle)
                                    .AppendInParameter("projekt", GetType(String), Projektnummer)
                                    .AppendInParameter("splitIndex", GetType(Short), splitPos.SplitIndex)
                                    .AppendInParameter("kzBestandBuchen", GetType(Short), Core.Tools.ConversionHelper.ToDBBoolean(lagerpos.BestandBuchen))
                                End With
                                cmdIns.ExecuteNonQuery()

                            Next

                        End If

                        'Chargen:ELBELORPpsRueckmeldungenChargen
                        If lagerpos.ChargenCollection IsNot Nothing Then

                            ' One row is written per batch entry. It takes the entry's own
                            ' quantity, not the place quantity, along with the entry's stock
                            ' handle.
                            For Each eintrag As ChargenEintrag In lagerpos.ChargenCollection

                                Dim cmdInsert As IGenericCommand = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand( _
                                    "INSERT INTO ELBELORPpsRueckmeldungenChargen" & _
                                    " (Mandant, RueckmeldungID, BatchID, Charge, PlatzID, Menge, SplitIndex," & _
                                    " KZBestandBuchen, MengeLPGebucht, BestandsID)" & _
                                    "VALUES (@mandantId, @rueckmeldungId, @batchId, @charge, @platzId, @menge, @splitIndex, @kzBestandBuchen," & _
                                    " @mengeLpGebucht, @bestandsId)")

                                With cmdInsert
                                    .AppendInParameter("mandantId", GetType(Short), _mandant.Id)
                                    .AppendInParameter("rueckmeldungId", GetType(Integer), RueckmeldungsHandle)
                                    .AppendInParameter("batchId", GetType(Integer), BatchHandle)
                                    .AppendInParameter("charge", GetType(String), eintrag.Charge)
                                    .AppendInParameter("platzId", GetType(Integer), lagerpos.PlatzHandle)
                                    .AppendInParameter("menge", GetType(Decimal), eintrag.Menge)
                                    .AppendInParameter("splitIndex", GetType(Short), splitPos.SplitIndex)
                                    .AppendInParameter("kzBestandBuchen", GetType(Short), Core.Tools.ConversionHelper.ToDBBoolean(lagerpos.BestandBuchen))
                                    .AppendInParameter("mengeLpGebucht", GetType(Decimal), 0D)
                                    .AppendInParameter("bestandsId", GetType(Integer), eintrag.BestandsHandle)

                                End With
                                cmdInsert.ExecuteNonQuery()

                            Next

                        End If

                    Next


                End If

            Next

        Else

            ' The flat list fills the same three tables as the split branch but supplies no
            ' SplitIndex value. If Lagerplaetze is Nothing, only the deletes above take effect.
            If Lagerplaetze IsNot Nothing Then
                For Each lagerpos As LagerPosition In Lagerplaetze
                    'Nur speichern, wenn: Lagerplatz und Menge ausgewählt sind
                    If lagerpos.Menge <> 0 And lagerpos.PlatzHandle <> 0 Then
                        '--------------------------------------------------------------

                        Dim cmdInsert As IGenericCommand = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand( _
                        "INSERT INTO ELBELORPpsRueckmeldungenLager" & _
                        " (RueckmeldungID, BatchID, PlatzID, Mandant, LagerbuchungID, Menge, KZBestandBuchen, MengeLPGebucht)" & _
                        " VALUES ( @rueckmeldungId, @batchId, @platzId, @mandantId, @lagerbuchungId, @menge, @kzBestandBuchen, @mengeLpGebucht)")
                        With cmdInsert
                            .AppendInParameter("rueckmeldungId", GetType(Integer), RueckmeldungsHandle)
                            .AppendInParameter("batchId", GetType(Integer), BatchHandle)
                            .AppendInParameter("platzId", GetType(Integer), lagerpos.PlatzHandle)
                            .AppendInParameter("mandantId", GetType(Short), _mandant.Id)
                            .AppendInParameter("lagerbuchungId", GetType(Integer), lagerpos.LagerbuchungHandle)
                            .AppendInParameter("menge", GetType(Decimal), lagerpos.Menge)
                            .AppendInParameter("kzBestandBuchen", GetType(Short), Core.Tools.ConversionHelper.ToDBBoolean(lagerpos.BestandBuchen))
                            .AppendInParameter("mengeLpGebucht", GetType(Decimal), 0D)
                        End With
                        ' Place rows need the same non-zero quantity and place as in the split
                        ' branch; serial and batch entries below are not filtered by that check.
                        cmdInsert.ExecuteNonQuery()
                    End If

                    'Seriennummern: ELBELORPpsRueckmeldungenSerienNr
                    If lagerpos.SeriennummernEintraege IsNot Nothing Then

                        For Each eintrag As SeriennummernEintrag In lagerpos.SeriennummernEintraege

                            Dim cmdInsert As IGenericCommand = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand( _
                            "INSERT INTO ELBELORPpsRueckmeldungenSerienNr" & _
                            " (Mandant, RueckmeldungID, BatchID, PlatzID," & _
                            "Seriennummer, BelIDFa, Projekt, KZBestandBuchen)" & _
                            " VALUES (@mandantId, @rueckmeldungId, @batchId, @platzId, @seriennummer, @belegIdFa, @projekt, @kzBestandBuchen)")

                            With cmdInsert
                                .AppendInParameter("mandantId", GetType(Short), _mandant.Id)
                                .AppendInParameter("rueckmeldungId", GetType(Integer), RueckmeldungsHandle)
                                .AppendInParameter("batchId", GetType(Integer), BatchHandle)
                                .AppendInParameter("platzId", GetType(Integer), lagerpos.PlatzHandle)
                                .AppendInParameter("seriennummer", GetType(String), eintrag.Seriennummer)
                                .AppendInParameter("belegIdFa", GetType(Integer), BelegHandle)
                                .AppendInParameter("projekt", GetType(String), Projektnummer)
                                .AppendInParameter("kzBestandBuchen", GetType(Short), Core.Tools.ConversionHelper.ToDBBoolean(lagerpos.BestandBuchen))
                            End With
                            cmdInsert.ExecuteNonQuery()
                        Next
                    End If

                    'Chargen:ELBELORPpsRueckmeldungenChargen
                    If lagerpos.ChargenCollection IsNot Nothing Then

                        For Each eintrag As ChargenEintrag In lagerpos.ChargenCollection

                            Dim cmdInsert As IGenericCommand = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand( _
                                "INSERT INTO ELBELORPpsRueckmeldungenChargen" & _
                                " (Mandant, RueckmeldungID, BatchID, Charge, PlatzID, Menge," & _
                                " KZBestandBuchen, MengeLPGebucht, BestandsID) VALUES" & _
                                " (@mandantId, @rueckmeldungId, @batchId, @charge, @platzId, @menge, @kzBestandBuchen," & _
                                " @mengeLpGebucht, @bestandsId)")

                            With cmdInsert
                                .AppendInParameter("mandantId", GetType(Short), _mandant.Id)
                                .AppendInParameter("rueckmeldungId", GetType(Integer), RueckmeldungsHandle)
                                .AppendInParameter("batchId", GetType(Integer), BatchHandle)
                                .AppendInParameter("charge", GetType(String), eintrag.Charge)
                                .AppendInParameter("platzId", GetType(Integer), lagerpos.PlatzHandle)
                                .AppendInParameter("menge", GetType(Decimal), eintrag.Menge)
                                .AppendInParameter("kzBestandBuchen", GetType(Decimal), Core.Tools.ConversionHelper.ToDBBoolean(lagerpos.BestandBuchen))
                                .AppendInParameter("mengeLpGebucht", GetType(Decimal), 0D)
                                .AppendInParameter("bestandsId", GetType(Integer), eintrag.BestandsHandle)

                            End With
                            cmdInsert.ExecuteNonQuery()

                        Next

                    End If
                Next
            End If
        End If

        ' Every path that reaches the end returns True; there is no False result.
        Return True

    End Function

    ''' <summary>
    ''' Saves an article withdrawal. It looks for a storage place in a fixed order: the handle
    ''' already set, then the article's place if the setting allows it, then the place of the
    ''' document position, then the article's place. It then fills the good quantity, builds a
    ''' default place list, books the withdrawal and computes the prices.
    ''' </summary>
    Private Sub SaveRueckmeldungArtikelentnahme()
        If BelegHandle = 0 Then
            ' Both checks use error code 5071 and differ only in their message, and both throw
            ' before any data is read.
            Throw New RueckmeldungOfficeLineException(5071, My.Resources.ErrorRueckmeldungBelegFehlt) 'Beleg fehlt
        End If

        If Artikelnummer = String.Empty Then
            Throw New RueckmeldungOfficeLineException(5071, My.Resources.ErrorRueckmeldungArtikelFehlt) 'Artikelnummer fehlt
        End If

        Dim lagerplatzHandleArtikel As Integer
        ' This call must come first: it fills MitLagerfuehrung and NksLager, which are used
        ' further down, and returns the article's default place in the local variable.
        ArtikelDetailsReadIn(lagerplatzHandleArtikel)

        'Soll sich der Lagerplatz aus dem Artikel holen?
        If LagerplatzHandle = 0 Then
            ' The article's place is taken here only when the all-users setting returns 2.
            ' Otherwise the document position is asked first, and the article's place is used only
            ' as the last fallback.
            If _mandant.PropertyManager.PropertiesAllUsers.PpsLagerplatzUebernahme(2S) = 2 Then
                LagerplatzHandle = lagerplatzHandleArtikel
            End If
        End If


        ' Example: the handle is 0, the setting is not 2, the position's PlatzID is 0 and the
        ' article's PlatzID is 12, so the lookup yields 0 and LagerplatzHandle ends as 12.
        If LagerplatzHandle = 0 Then
            'Den Lagerplatz aus dem Verbrauch holen
            LagerplatzHandle = _mandant.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORPpsFaBelegePositionen", _
                "Mandant = " & _mandant.Id & _
                " AND BelPosID = " & BelegPositionsHandle, 0)
            ' The lookup returns the given default 0 when there is no matching position row, which
            ' also leads to the article fallback.
            If LagerplatzHandle = 0 Then
                'Lagerplatz aus Artikel eintragen
                LagerplatzHandle = lagerplatzHandleArtikel
            End If
        End If


        ' Hier wird keine Menge eingegeben; MengeGut wird mit Menge vorbelegt.
        If MengeGut = 0 Then

            ' Runs only when no good quantity was given. It sets MengeGut from Menge and raises
            ' Menge by the computed shrinkage.
            MengeGutSetAndSchwundmengeCalculate(BelegPositionsHandle)

        End If


        ' Falls mehrere Lagerplätze verwendet werden sollen,
        ' sollten diese auch als Menge für den Lagerzugang existieren.
        If LagerplatzHandle <> 0 AndAlso Lagerplaetze Is Nothing Then
            ' A default list is built only when a place is known, no list exists yet and the
            ' article is stock-managed.
            If MitLagerfuehrung Then

                Lagerplaetze = New LagerPositionCollection

                Dim defaultEntry As New LagerPosition
                defaultEntry.PlatzHandle = LagerplatzHandle
                If defaultEntry.PlatzHandle = 0 Then
                    defaultEntry.Kurzbezeichnung = "*"
                Else
                    ' The store label returned here becomes the key of the entry in the
                    ' collection.
                    defaultEntry.Kurzbezeichnung = LagerHelper.GetLagerkennung(_mandant, defaultEntry.PlatzHandle)
                End If
                defaultEntry.Menge = Menge

                ' The single entry carries the full Menge, which at this point already includes
                ' any shrinkage added above.
                Lagerplaetze.Add(defaultEntry, defaultEntry.Kurzbezeichnung)

                ' Lagerplatzzuordnung automatisch befüllen (bei pflichtig und bei fester zuordnnung)
                LagerplatzzuordnungAutoCreate()

            End If
        End If

        ' Den Bestand buchen (Wenn es keine Liste mit Mengen gibt, hier abbrechen)
        If MitLagerfuehrung Then
            If Lagerplaetze Is Nothing Then
                ' A missing list is recorded as an error instead of being thrown, so the save goes
                ' on to compute the prices.
                Errors.AppendError(5035, My.Resources.ErrorPositionNoLagerFormat(BelegHandle, RueckmeldungsHandle))
            Else
                LagerentnahmeBuchen()
            End If
        End If


        ' Einzelpreis aus der Angebot/Auftragsposition oder aus dem Artikelpreisen
        ' (ELBELORPreise), falls Einzelpreis =0 oder nicht manuell pflegbar
        If EinzelpreisIst = 0 AndAlso IstEinzelpreisManuell = False Then
            ' The price is looked up only when no unit price is set and manual entry is not
            ' allowed; a manually kept price is left alone. This path passes 2S, while the scrap
            ' path passes 7S.
            EinzelpreisIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_mandant, 2S, Artikelnummer, 0S, AuspraegungsHandle)
        End If

        ' Gesamtpreis errechnen
        GesamtpreisIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(Menge, EinzelpreisIst)

    End Sub

    ''' <summary>
    ''' Reads the position's shrinkage and its kind and asks SchwundCalculate for a quantity that
    ''' includes shrinkage, then keeps only the difference. Example: Menge 100 and a result of 105
    ''' give SchwundMenge 5, then MengeGut 100 and Menge 105. Whenever Menge is not 0 the condition
    ''' holds, so net and gross are always set that way.
    ''' </summary>
    Public Sub MengeGutSetAndSchwundmengeCalculate(ByVal belegPositionsHandle As Integer)

        Dim cmdText As String = "SELECT Schwund, Schwundart" &
                                " FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted)" &
                                " WHERE Mandant = " & _mandant.Id &
                                " AND BelPosID = " & belegPositionsHandle
        ' If there is no position row, Read is False and SchwundMenge, MengeGut and Menge stay
        ' unchanged.
        Using reader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(cmdText, GenericReaderBehaviour.SingleRow)

            If reader.Read Then

                SchwundMenge = Fertigungsauftrag.Tools.SchwundCalculate(reader.GetDecimal("Schwund"), reader.GetString("Schwundart"), Menge, NksLager)
                SchwundMenge -= Menge
                If (Menge - SchwundMenge) <> MengeGut Or Menge <> 0 Then
                    MengeGut = Menge
                    Menge = Menge + SchwundMenge
                End If

            End If

        End Using

    End Sub

    ''' <summary>
    ''' Loads the article's stock settings into the class properties and returns the article's
    ''' PlatzID through the ByRef argument. The function always returns True, even when no article
    ''' row is found.
    ''' </summary>
    Private Function ArtikelDetailsReadIn(Optional ByRef lagerplatzHandle As Integer = 0) As Boolean
        Dim cmdText As String = "SELECT Chargenpflicht, Nachweispflicht, DezimalstellenLager," & _
                                " Lagerfuehrung, PlatzID, Lagerplatzzuordnung, UmrechnungsfaktorLME," & _
                                " DezimalstellenBasis, Entnahmeverfahren" & _
                                " FROM ELBELORArtikel WITH(Readuncommitted)" & _
                                " WHERE Mandant = " & _mandant.Id & _
                                " AND Artikelnummer = " & Core.Tools.SqlStrings.ToSqlString(Artikelnummer)


        Using reader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(cmdText, GenericReaderBehaviour.SingleRow)
            If reader.Read = True Then
                NksLager = reader.GetInt16("DezimalstellenLager")
                MitLagerfuehrung = reader.GetDBBoolean("Lagerfuehrung")
                ' The ByRef argument is written only when a row exists; otherwise the caller's
                ' variable keeps its value.
                lagerplatzHandle = reader.GetInt32("PlatzID")
                HatLagerplatzzuordnung = reader.GetDBBoolean("Lagerplatzzuordnung")
                UmrechnungsfaktorLme = reader.GetDecimal("UmrechnungsfaktorLME")
                NksBasis = reader.GetInt16("DezimalstellenBasis")
                IstChargenPflichtig = (reader.GetInt16("Chargenpflicht") = 3) ' 3 = Pflicht
                ' Proof of origin uses the same value 3 for mandatory as the batch flag.
                IstNachweisPflichtig = (reader.GetInt16("Nachweispflicht") = 3)
                Entnahmeverfahren = reader.GetString("Entnahmeverfahren")


                ' Without this license token the article's place-assignment flag is always
                ' switched off, whatever is stored for the article.
                If _mandant.IsLicenseTokenActive("LagerErweitert") = False Then
                    'Jobpreis und Lagerplatzzuordnung ab Lose abschneiden => Lizensierung
                    HatLagerplatzzuordnung = False
                End If
            End If

            ' This runs even when no row was read, so a missing or zero conversion factor always
            ' ends up as 1.
            If UmrechnungsfaktorLme = 0 Then
                UmrechnungsfaktorLme = 1
            End If
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Saves a scrap feedback. It uses the same checks (code 5081) and the same place search as the
    ''' withdrawal, but it sets no good quantity, computes prices before booking, and books a stock
    ''' receipt instead of a withdrawal.
    ''' </summary>
    Private Sub SaveRueckmeldungVerschnitt()
        ' Update / Insert eines Datensatzes

        If BelegHandle = 0 Then
            Throw New RueckmeldungOfficeLineException(5081, My.Resources.ErrorRueckmeldungBelegFehlt)  'Beleg fehlt
        End If

        If Artikelnummer = String.Empty Then
            ' Both checks throw before ArtikelDetailsReadIn, so nothing is read for an incomplete
            ' feedback.
            Throw New RueckmeldungOfficeLineException(5081, My.Resources.ErrorRueckmeldungArtikelFehlt)
        End If

        Dim lagerplatzHandleArtikel As Integer
        ArtikelDetailsReadIn(lagerplatzHandleArtikel)

        'Soll sich der Lagerplatz aus dem Artikel holen?
        If LagerplatzHandle = 0 Then
            ' Same rule as for the withdrawal: the article's place is taken first only when the
            ' setting returns 2.
            If _mandant.PropertyManager.PropertiesAllUsers.PpsLagerplatzUebernahme(2S) = 2 Then
                LagerplatzHandle = lagerplatzHandleArtikel
            End If
        End If

        ' Here too the document position's place comes before the article's place; a lookup
        ' without a matching row gives 0.
        If LagerplatzHandle = 0 Then
            'Den Lagerplatz aus dem Verbrauch holen
            LagerplatzHandle = _mandant.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORPpsFaBelegePositionen", _
                "Mandant = " & _mandant.Id & _
                " AND BelPosID = " & BelegPositionsHandle, 0)
            If LagerplatzHandle = 0 Then
                LagerplatzHandle = lagerplatzHandleArtikel
            End If
        End If


        ' Falls mehrere Lagerplätze verwendet werden sollen,
        ' sollten diese auch als Menge für den Lagerzugang existieren.
        If LagerplatzHandle <> 0 AndAlso Lagerplaetze Is Nothing Then
            ' Unlike the withdrawal, the list is created before the stock-management check, so an
            ' article without stock management gets an empty list here.
            Lagerplaetze = New LagerPositionCollection
            If MitLagerfuehrung Then
                Dim defaultEntry As New LagerPosition
                defaultEntry.PlatzHandle = LagerplatzHandle
                If defaultEntry.PlatzHandle = 0 Then
                    defaultEntry.Kurzbezeichnung = "*"
                Else
                    defaultEntry.Kurzbezeichnung = LagerHelper.GetLagerkennung(_mandant, defaultEntry.PlatzHandle)
                End If
                defaultEntry.Menge = Menge

                ' The one entry takes the full Menge; no shrinkage is added in this path.
                Lagerplaetze.Add(defaultEntry, defaultEntry.Kurzbezeichnung)

                ' Lagerplatzzuordnung automatisch befüllen (bei pflichtig und bei fester zuordnnung)
                LagerplatzzuordnungAutoCreate()

            End If
        End If


        ' Einzelpreis aus dem Wareneingang oder aus den
        ' Artikelpreisen (ELBELORPreise), falls Einzelpreis = 0
        ' oder nicht manuell pflegbar
        If EinzelpreisIst = 0 AndAlso IstEinzelpreisManuell = False Then
            ' Price type 7S is passed here, against 2S for the withdrawal; other arguments are the
            ' same.
            EinzelpreisIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(_mandant, 7S, Artikelnummer, 0S, AuspraegungsHandle)
        End If

        ' Gesamtpreis errechnen
        GesamtpreisIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(Menge, EinzelpreisIst)

        ' Den Bestand buchen
        If MitLagerfuehrung Then
            ' The receipt is booked after the prices are set, and this path does not check
            ' Lagerplaetze for Nothing before booking.
            LagerzugangBuchen()
        End If
    End Sub
#End Region
End Class
