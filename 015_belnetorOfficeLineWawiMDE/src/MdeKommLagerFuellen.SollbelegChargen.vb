Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Linq
Imports System.Data
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine


''' =======================================================================
''' <summary>
''' LagerFuellen generell beinhaltet Kommissionieren und Lagerfuellen (Umlagern)
''' </summary>
''' =======================================================================
Partial Public Class MdeKommLagerFuellen
    Implements IDisposable

#Region " Private Member "

    ' Chargenbestandsliste

#End Region  ' Private Member

#Region " Methoden "

    ''' -----------------------------------------------------------------------
    ''' <summary>
    ''' Ergänzt pro Mengeneinheit ein Sollbeleg Position mit 
    ''' referenzfeldern (MdePosReferenzen)
    ''' </summary>
    ''' <param name="mdeBeleg"></param>
    ''' <param name="mdePosAdd"></param>
    ''' -----------------------------------------------------------------------
    Private Sub SetSollbelegReferenzen(ByVal mdeBeleg As MdeBeleg, ByVal mdePosAdd As MdeBelegPosition)
        Try
            If mdeBeleg Is Nothing Then Return
            If mdePosAdd Is Nothing Then Return

            ' Both parameters are created empty when neither exists yet, so the memo always
            ' carries the pair and the two lists below stay aligned entry for entry.
            If InStr(1, mdeBeleg.Memo, "ReferenzBelID", CompareMethod.Text) <= 0 _
                AndAlso InStr(1, mdeBeleg.Memo, "ReferenzNummer", CompareMethod.Text) <= 0 Then
                mdeBeleg.Memo = SetParameter(mdeBeleg.Memo, "ReferenzBelID", "")
                mdeBeleg.Memo = SetParameter(mdeBeleg.Memo, "ReferenzNummer", "")
            End If

            ' Karteikartenmemo-Parameter sammeln und um die Werte der aktuellen Referenz ergänzen
            Dim sRefBelId As String = CStr(mdePosAdd.Parent.ReferenzBelId)
            Dim sParamRefBelId As String = GetParameter(mdeBeleg.Memo, "ReferenzBelID", "")

            Dim sRefNummer As String = mdePosAdd.Parent.Referenznummer
            ' ":=" is removed before ":" so that no "=" is left behind; in the other order
            ' "A:=1" would become "A=1" instead of "A1".
            sRefNummer = CustomReplace(sRefNummer, "", ":=")  ' Entfernen: Falls Referenz bei =-Ereignis erzeugt wird
            sRefNummer = CustomReplace(sRefNummer, "", ":")   ' Entfernen: Falls Referenz bei =-Ereignis erzeugt wird
            Dim sParamRefNummer As String = GetParameter(mdeBeleg.Memo, "ReferenzNummer", "")

            ' The first reference fills both lists; later references are appended in the order
            ' they arrive.
            If sParamRefBelId = "" Then
                ' Noch keine Inhalte: initialisieren
                sParamRefBelId = sRefBelId
                sParamRefNummer = sRefNummer
            Else
                ' Falls nicht enthalten: hinzufügen, SortierungsKriterium Entstehungsreihenfolge
                Dim bBelIdGefunden As Boolean = False

                ' Count is used as the number of list entries here, so each pass compares one
                ' stored id with the current one.
                For iA As Integer = 1 To Count(sParamRefBelId, ",")
                    If Parse(sParamRefBelId, iA, ",") = sRefBelId Then
                        bBelIdGefunden = True
                        Exit For
                    End If
                Next

                ' The id and the number are appended together, so entry n of ReferenzNummer
                ' always belongs to entry n of ReferenzBelID. When the id is already present,
                ' neither list changes, even if the number differs.
                If Not bBelIdGefunden Then
                    If Len(sParamRefBelId) > 0 Then sParamRefBelId &= ","
                    sParamRefBelId &= sRefBelId
                    If Len(sParamRefNummer) > 0 Then sParamRefNummer &= ","
                    sParamRefNummer &= sRefNummer
                End If
            End If

            ' Karteikartennotiz neu setzen
            mdeBeleg.Memo = SetParameter(mdeBeleg.Memo, "ReferenzBelID", sParamRefBelId)
            mdeBeleg.Memo = SetParameter(mdeBeleg.Memo, "ReferenzNummer", sParamRefNummer)

            ' Karteikartenbelegfelder setzen
            If (mdeBeleg.ReferenzBelId = 0) And (Count(sParamRefBelId, ",") = 1) Then
                ' WENN Einzelnummerninhalt THEN ReferenzKopfdaten übernehmen 
                mdeBeleg.ReferenzBelId = mdePosAdd.Parent.ReferenzBelId
                mdeBeleg.Referenznummer = mdePosAdd.Parent.Referenznummer
                mdeBeleg.ReferenzA0Empfaenger = mdePosAdd.Parent.ReferenzA0Empfaenger
                mdeBeleg.ReferenzA1AdressNr = mdePosAdd.Parent.ReferenzA1AdressNr
                mdeBeleg.Versandart = mdePosAdd.Parent.Versandart
                mdeBeleg.Lieferbedingung = mdePosAdd.Parent.Lieferbedingung
                ' Briefanschrift übernehmen, falls vorhanden in Referenz
                mdeBeleg.A1Anrede = mdePosAdd.Parent.A1Anrede
                mdeBeleg.A1Name1 = mdePosAdd.Parent.A1Name1
                mdeBeleg.A1Name2 = mdePosAdd.Parent.A1Name2
                mdeBeleg.A1Zusatz = mdePosAdd.Parent.A1Zusatz
                mdeBeleg.A1Strasse = mdePosAdd.Parent.A1Strasse
                mdeBeleg.A1PLZ = mdePosAdd.Parent.A1PLZ
                mdeBeleg.A1Ort = mdePosAdd.Parent.A1Ort
                mdeBeleg.A1Land = mdePosAdd.Parent.A1Land
            Else
                If mdeBeleg.ReferenzBelId <> mdePosAdd.Parent.ReferenzBelId Then
                    ' WENN ReferenzBelId Inhalt ungleich Belegrefbelid THEN
                    ' sind  Belegreferenzen unterschiedlich
                    mdeBeleg.ReferenzBelId = 0
                    mdeBeleg.Referenznummer = "<diverse>"
                    mdeBeleg.ReferenzA0Empfaenger = "<diverse>"
                    mdeBeleg.ReferenzA1AdressNr = 0
                    mdeBeleg.Versandart = "<diverse>"
                    mdeBeleg.Lieferbedingung = "<diverse>"
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller continues and the memo may be
            ' only partly updated.
            Tools.LogError(ex, Errors)
        End Try
    End Sub

    Private Function CreateDummyMdePos(ByVal rs As IGenericRecordset, mdeBeleg As MdeBeleg) As MdeBelegPosition
        Try

            Dim mdePos As MdeBelegPosition = mdeBeleg.addPosition
            mdePos.Initialize(_mandant)

            With mdePos
                ' Artikelinitialisierung
                .InitArtikel(rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"), True)
                .lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel

                ' Ziellagerplatzid
                .LagerplatzID = rs.GetInt32("ZiellagerplatzID")

                ' Herkunftsquelle Baustein für globale Suche
                .HerkunftsLPKennung = rs.GetInt32("HerkunftslagerplatzID")

                ' Hinweis: Menge muss auf ganzzahligen Wert beschränkt sein. 
                ' Da unter bestimmten Bedinungen Mengen aus der Datenbank auch Nachkommastellen enthalten können
                ' schneiden wir an dieser Stelle die Nachkommastellen ab
                .Menge = rs.GetDecimal("MengeLager") - (ConversionHelper.ToDecimal(rs.GetDecimal("MengeLager")) Mod 1D)
                .MengeBasis = rs.GetDecimal("MengeBasis")

                ' Wichtig: Mengenart setzen (Basiseinheit), damit ggf. automatisch erzeugte Positionen sofort 
                ' im MDE-Javascript mit den richtigen Mengen erstellt werden.
                .MengeArt = 3

            End With

            ' WENN MDE Belegart mit Positionsreferenzen
            If MdeBelegarten.MdeBelegartMitPositionsReferenzen(_mandant, mdeBeleg.MdeBelegKennzeichen) Then
                ' The reference copies Menge and MengeBasis from the position, so it must be
                ' created after the quantities above are set.
                Dim posRef As MdePositionReferenz = mdePos.AddMdePositionReferenz()

                With posRef
                    ' Only the date part is used, so the time of Belegdatum does not affect
                    ' the earliest date taken below.
                    .Liefertermin = mdeBeleg.Belegdatum.Date
                    .MengeBasis = .Parent.MengeBasis
                    .Menge = .Parent.Menge
                    .Referenznummer = ""
                    .ReferenzTyp = mdeBeleg.ReferenzTyp
                    .ReferenzBelId = mdeBeleg.ReferenzBelId
                    ' The count is read after addPosition has run, so moving that call changes
                    ' the value stored here.
                    .ReferenzBelPosId = mdeBeleg.MdePositionen.Count
                End With
            End If

            ' Liefertermin initialisieren
            If mdePos IsNot Nothing Then
                ' The position gets the earliest delivery date of its references. Without
                ' references its Liefertermin is left unchanged.
                If mdePos.MdePosReferenzen.Any() Then
                    mdePos.Liefertermin = mdePos.MdePosReferenzen.Min(Function(x) x.Liefertermin)
                End If
            End If
            Return mdePos
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' -----------------------------------------------------------------------
    ''' <summary>
    ''' Zählt die vorhandenen Sollbelege. Ein Sollbeleg wird als vorhanden angesehen, 
    ''' wenn gültige Werte in Form von Daten enthalten sind.
    ''' </summary>
    ''' <param name="bEk">Quellbelegart Einkauf</param>
    ''' <param name="bVk">Quellbelegart Verkauf</param>
    ''' <param name="bLager">Quellbelegart Lager</param>
    ''' <param name="bKom">Quellbelegart Kommissionierung</param>
    ''' <param name="bPps">Quellbelegart Pps</param>
    ''' -----------------------------------------------------------------------
    Private Function CountSollbelege(ByVal bEk As Boolean,
                                     ByVal bVk As Boolean,
                                     ByVal bLager As Boolean,
                                     ByVal bKom As Boolean,
                                     ByVal bPps As Boolean,
                                     ByVal sUserFilterMdeBelegarten As String,
                                     ByVal lMdeKommLagerPropertyId As Integer,
                                     ByVal nMdeQuellbelegartenLieferterminZeitraumTage As Short,
                                     Optional lZielLp As Integer = 0, Optional sZiellager As String = "",
                                     Optional sZielStandort As String = "",
                                     Optional sZielKommissionierzone As String = "") As Integer

        ' The clause comes from the same builder that selects the demand, so this count
        ' matches what that selection returns for the same arguments.
        Dim cls As String = MdeKommLagerFuellenDataProvider.GetRecordsourceClauseByBedarf(Mandant, bEk, bVk, bLager, bKom, bPps, sUserFilterMdeBelegarten, lMdeKommLagerPropertyId, nMdeQuellbelegartenLieferterminZeitraumTage, True, ArtikelMitPickplatz, False, lZielLp, sZiellager, sZielStandort, sZielKommissionierzone)

        Return _mandant.MainDevice.GenericConnection.Lookup.RowCount("abaMdeBelege", cls)
    End Function

    ''' <summary>
    ''' Oeffnet das Recordset, welches zur Abarbeitung der Lagermengen herangezogen wird.
    ''' </summary>
    ''' <param name="filterClause"></param>
    Private Sub OpenArtikelLagerMengenRecordset(ByVal filterClause As String)

        Const TABLE_NAME As String = "abaTmpMdeKommissionierlagerFuellen"
        ' Sortierung: es kann nicht nach Positon sortiert werden, da die Sortierung vor der eigentlichen Selektion anläuft
        Dim sortOrder As String = $"{TABLE_NAME}.HerkunftslagerplatzID, {TABLE_NAME}.Artikelnummer, {TABLE_NAME}.AuspraegungID, {TABLE_NAME}.ID"

        ' An earlier recordset is closed first, so repeated calls do not leave it open.
        If _mrsArtikelLagerMengen IsNot Nothing Then
            _mrsArtikelLagerMengen.Close()
            _mrsArtikelLagerMengen = Nothing
        End If

        Dim sbFilterClause As StringBuilder = New StringBuilder()
        ' The temporary table is shared. Restricting it to this connection and company keeps
        ' rows of other sessions out.
        sbFilterClause.AppendFormat("ConnID={0} AND Mandant={1}", ConnID, _mandant.Id)

        If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(filterClause) Then
            If Len(sbFilterClause.ToString()) > 0 Then sbFilterClause.Append(" AND ")

            ' The caller's filter is wrapped in parentheses so that an OR inside it cannot
            ' bypass the ConnID/Mandant restriction.
            sbFilterClause.AppendFormat("({0})", filterClause)
        End If

        Dim orderClause As String

        If String.IsNullOrEmpty(_userDefinedSortOrder) Then
            orderClause = sortOrder
        Else
            ' Benutzerdefinierte Sortierung vor die Default-Sortierung stellen
            Dim clsUserOrder As String = _userDefinedSortOrder.Trim()

            ' Only one leading and one trailing comma are removed. For example, ",Lagerplatz,"
            ' becomes "Lagerplatz" and yields "Lagerplatz , ...HerkunftslagerplatzID, ...".
            If Left(clsUserOrder, 1) = "," Then
                clsUserOrder = Mid(clsUserOrder, 2)
            End If

            If Right(clsUserOrder, 1) = "," Then
                clsUserOrder = Left(clsUserOrder, Len(clsUserOrder) - 1)
            End If


            ' The user's columns take priority. The default columns, ending with ID, decide
            ' ties so that the order stays deterministic.
            orderClause = $"{clsUserOrder} , {sortOrder}"
        End If

        Dim sql As StringBuilder = New StringBuilder()
        sql.Append("SELECT " & TABLE_NAME & ".* FROM " & TABLE_NAME)
        sql.AppendFormat(" WHERE {0}", sbFilterClause.ToString())

        If Not String.IsNullOrEmpty(orderClause) Then
            sql.AppendFormat(" ORDER BY {0}", orderClause)
        End If

        _mrsArtikelLagerMengen = _mandant.MainDevice.GenericConnection.OpenRecordset(sql.ToString(), False)
    End Sub

    Private Function GetArtikelHelperOl(ByVal artikelnummer As String, ByVal auspraegungId As Integer) As ArtikelHelperOL
        ' Cached per article number and AuspraegungID. _artikelHelperOlList must be created
        ' before the first call.
        Dim key As String = $"{artikelnummer}::{auspraegungId}"

        If _artikelHelperOlList.ContainsKey(key) Then
            Return _artikelHelperOlList.Item(key)
        Else
            Dim artikelHelperOL As ArtikelHelperOL = New ArtikelHelperOL(Mandant, artikelnummer, auspraegungId, Nothing)

            ' A helper that reports errors is thrown and not cached, so the next call for the
            ' same key tries again.
            If artikelHelperOL.Errors.NumberOfErrors > 0 Then Throw New OfficeLineException(artikelHelperOL.Errors.GetDescriptionSummary())

            _artikelHelperOlList.Add(key, artikelHelperOL)

            Return artikelHelperOL
        End If
    End Function


    Private Sub ReadChargenbestaende()
        Dim bestand As IDictionary(Of String, ChargenBestandsItem) = Nothing

        RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.LagerbestaendeWerdenErmittelt))

        Dim rs As IGenericRecordset = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBedarfAlleArtikelMitChargenpflichtRecordset(_mandant, ConnID)

        RaiseEvent StatusReset(Me, New EventArgs())

        If Not rs.BOF And Not rs.EOF Then
            RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.LagerbestaendeWerdenErmittelt, rs.RecordCount))
        End If

        While Not rs.EOF
            ' Each mode passes exactly one target filter (Standort, Kommissionierzone, Lager
            ' or Lagerplatz) and leaves the others empty or 0.
            Select Case Me.GetZielLagerMode

                ' Standort
                Case MdeLagerMode.LagerModeStandort
                    bestand = MdeKommLagerFuellenDataProvider.ReadArtikelLagerBestandChargen(_mandant, rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"), _zielStandort, "", "", 0, Me.ChargeMitArtikelvarianten)

                    ' Kommissionierzone	
                Case MdeLagerMode.LagerModeKommissionierzone
                    bestand = MdeKommLagerFuellenDataProvider.ReadArtikelLagerBestandChargen(_mandant, rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"), "", _zielKommissionierzone, "", 0, Me.ChargeMitArtikelvarianten)

                    ' Lager	
                Case MdeLagerMode.LagerModeLager
                    bestand = MdeKommLagerFuellenDataProvider.ReadArtikelLagerBestandChargen(_mandant, rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"), "", "", _ziellager, 0, Me.ChargeMitArtikelvarianten)

                    ' Lagerplatz
                Case MdeLagerMode.LagerModeLagerplatz
                    bestand = MdeKommLagerFuellenDataProvider.ReadArtikelLagerBestandChargen(_mandant, rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"), "", "", "", _zielLagerplatzId, Me.ChargeMitArtikelvarianten)

            End Select


            If bestand IsNot Nothing Then
                ' Chargenbestaende über alle Herkünfte in eine Liste zusammenfassen.
                For Each bestandsItem As KeyValuePair(Of String, ChargenBestandsItem) In bestand

                    If _chargenBestand.ContainsKey(bestandsItem.Key) Then
                        With _chargenBestand(bestandsItem.Key)
                            .Menge += bestandsItem.Value.Menge
                        End With
                    Else
                        ' The item object itself is stored, so the += above and later
                        ' MengeVerwendet updates change this same object.
                        _chargenBestand.Add(bestandsItem)
                    End If
                Next
            End If

            RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())
            rs.MoveNext()
        End While

        rs.Close()
        RaiseEvent MeterRemove(Me, New EventArgs())

    End Sub

    ''' <summary>
    ''' Add sollbeleg positionen with chargenverwendung
    ''' pro chargenbestand
    ''' </summary>
    ''' <param name="mdeBeleg"></param>
    Private Sub FillSollbelegChargenbestaende(ByVal mdeBeleg As MdeBeleg)

        Dim mdePosNeuList As IList(Of MdeBelegPosition) = New List(Of MdeBelegPosition)
        Dim mdePosChangedList As IList(Of MdeBelegPosition) = New List(Of MdeBelegPosition)

        Try
            With mdeBeleg.MdePositionen

                ' Positions are walked from the end. New positions from other storage places
                ' are collected in lists and are not inserted into this collection.
                For idx As Integer = .Count - 1 To 0 Step -1
                    Dim mdePos As MdeBelegPosition = .Item(idx)

                    If Not mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For
                    ' Only positions flagged by Chargenpflicht with a positive base quantity
                    ' are filled with batches.
                    If Not BitOperations.IsTrue(mdePos.Chargenpflicht, 2) Then Continue For
                    If String.IsNullOrWhiteSpace(mdePos.Artikelnummer) Then Continue For
                    If mdePos.MengeBasis = 0 Then Continue For

                    ' Batches are consumed in the order this dictionary returns them; earlier
                    ' entries are used first.
                    Dim dicChargenbestand As IDictionary(Of String, ChargenBestandsItem) = GetChargenBestandOrderByVerfallsdatum(mdePos.Artikelnummer, mdePos.AuspraegungID, True)


                    For Each chargenBestandItem As KeyValuePair(Of String, ChargenBestandsItem) In dicChargenbestand


                        ' Mengen nur bis zur Positionsmenge füllen
                        ' Es würde dazu führen, dass eine Charge bei jedem Durchlauf überarbeitet wird
                        Dim mengePositionsreferenzen As Decimal = 0

                        For Each posRef As MdePositionReferenz In mdePos.MdePosReferenzen
                            mengePositionsreferenzen += posRef.MdePosRefChargen.Sum(Function(c) c.Menge)
                        Next

                        If mengePositionsreferenzen >= mdePos.MengeBasis Then Exit For

                        ' Bestandsmenge ermitteln und ggf. die Chargenmenge übernehmen
                        Dim mengeChargeVerfuegbar As Decimal = chargenBestandItem.Value.Menge - chargenBestandItem.Value.MengeVerwendet

                        ' es ist keine Menge verfügbar; weiter zum nächsten Datensatz
                        If mengeChargeVerfuegbar <= 0 Then Continue For

                        FillSollbelegPosCharge(mdePos, chargenBestandItem.Value, mdePosNeuList, mdePosChangedList)
                    Next

                Next

                With mdeBeleg.MdePositionen

                    ' Walking backwards keeps the remaining indices valid while positions are
                    ' removed.
                    For idx As Integer = .Count - 1 To 0 Step -1
                        Dim mdePos As MdeBelegPosition = .Item(idx)

                        If Not mdePos.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For
                        If Not BitOperations.IsTrue(mdePos.Chargenpflicht, 2) Then Continue For
                        If String.IsNullOrWhiteSpace(mdePos.Artikelnummer) Then Continue For

                        ' Mengen nach allen Chargen angeschaut
                        If mdePos.MengeBasis = 0 Then
                            mdeBeleg.MdePositionenAll.Remove(mdePos)
                        Else
                            ' The check uses the references' MengeBasis, not their batch
                            ' quantities. A position whose reference exists but received no
                            ' batch therefore stays.
                            If mdePos.MdePosReferenzen.Sum(Function(r) r.MengeBasis) = 0 Then
                                mdeBeleg.MdePositionenAll.Remove(mdePos)
                            End If
                        End If
                    Next

                End With
            End With

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Füllt den Sollbeleg mit Chargen; falls noch Restmenge der Charge verfügbar ist, wird ein neuer Beleg erzeugt
    ''' </summary>
    ''' <param name="mdePos">Position im Beleg, die gedeckt werden muss</param>
    ''' <param name="bestandsItem">Chargenbestand; Menge, die zur Deckung verwendet werden kann</param>
    ''' <param name="mdePosNeuList">Liste, in der die Position gespeichert wird, die manuell dazugefügt werden soll</param>
    ''' <param name="mdePosChangedList">Liste, in der die Position gespeichert wird, die verändert wurde</param>
    Private Sub FillSollbelegPosCharge(ByVal mdePos As MdeBelegPosition, ByVal bestandsItem As ChargenBestandsItem, ByVal mdePosNeuList As IList(Of MdeBelegPosition), ByVal mdePosChangedList As IList(Of MdeBelegPosition))
        Try
            Dim restmenge As Decimal = bestandsItem.Menge - bestandsItem.MengeVerwendet

            ' Restmenge muss größer 0 sein
            If restmenge <= 0 Then Exit Sub

            ' Die bereits verwendete Menge darf in Summe nicht über der Menge der Position liegen
            Dim mengeReferenziert As Decimal = 0

            For Each posRef As MdePositionReferenz In mdePos.MdePosReferenzen
                mengeReferenziert += posRef.MdePosRefChargen.Sum(Function(c) c.Menge)
            Next

            ' Die Restmenge der Position ist also die Sollmenge minus bereits verwendete Menge
            Dim mengePosNochNichtGedeckt As Decimal = mdePos.MengeBasis - mengeReferenziert

            ' Es steht die minimale Menge aus Restmenge und Fehlmenge-Position zur Verfügung
            mengePosNochNichtGedeckt = Math.Min(mengePosNochNichtGedeckt, restmenge)

            ' Sollbelegposition hat keine zur Deckung benötigte Menge mehr 
            If mengePosNochNichtGedeckt <= 0 Then Exit Sub

            ' Falls keine Positionsreferenzen vorhanden sind, eine Referenzposition anlegen
            If mdePos.MdePosReferenzen.Count = 0 Then
                Dim mdePosRef As MdePositionReferenz = mdePos.AddMdePositionReferenz

                If MdeBelegarten.MdeBelegartMitPositionsReferenzen(_mandant, mdePos.Parent.MdeBelegKennzeichen) Then
                    ' Bei Belegart mit Positionsreferenzen die Referenz des Belegs aufnehmen, ansonsten auf leer setzen
                    With mdePosRef
                        .Referenznummer = ""
                        .ReferenzTyp = mdePos.Parent.ReferenzTyp
                        .ReferenzBelId = mdePos.Parent.ReferenzBelId
                        .ReferenzBelPosId = 0
                    End With
                Else
                    With mdePosRef
                        .Referenznummer = ""
                        .ReferenzTyp = ""
                        .ReferenzBelId = 0
                        .ReferenzBelPosId = 0
                    End With
                End If
                mdePosRef.MengeBasis = mdePos.MengeBasis
                mdePosRef.Menge = mdePos.Menge
                mdePosRef.MengeVerarbeitet = mdePos.MengeVerarbeitet
            End If

            Dim mengeActual As Decimal = 0

            ' Gleiche Charge im gleichen Lagerplatz steht zur Verfügung
            If mdePos.HerkunftsLPKennung = bestandsItem.PlatzId OrElse GetMdePosPlatzIdParameter(mdePos) = 0 Then
                ' Zur Position die Chargenreferenz hinzufügen; die Rückgabe legt die Menge fest, die tatsächlich übernommen werden kann
                mengeActual += FillSollbelegPosRefCharge(bestandsItem, mdePos, mengePosNochNichtGedeckt)
            Else
                ' Gleiche Charge im anderem Lagerplatz steht zur Verfügung
                Dim MdePosNew As MdeBelegPosition = CloneMdePos4ChargenBestand(mdePos, bestandsItem, restmenge, mengeActual)

                ' Neue Positionen werden hinzugefügt; die realen Positionen bleiben im Bestand und eine Kopie wird aufgenommen, die belegt wird
                mdePosNeuList.Add(MdePosNew)

                ' mdePos dient als Referenz; wird somit verändert
                mdePosChangedList.Add(mdePos)
            End If

            If mengeActual > 0 Then
                ' Deckung für richtige Charge eintragen
                Dim chargeKey As String = MakeChargeKey(bestandsItem.PlatzId, bestandsItem.Artikelnummer, bestandsItem.AuspraegungId, bestandsItem.Charge)

                ' This raises the used quantity, so later positions and passes see less of
                ' this batch.
                _chargenBestand.FirstOrDefault(Function(x) x.Key = chargeKey).Value.MengeVerwendet += mengeActual
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Function FillSollbelegPosRefCharge(ByVal bestandsItem As ChargenBestandsItem, ByVal mdePos As MdeBelegPosition, ByVal mengeChargeFill As Decimal) As Decimal
        Dim mengeActual As Decimal = 0

        ' Chargen in die Positionsreferenzen eintragen
        With mdePos
            ' Lagerplatz der Charge setzen
            If (Not .HerkunftsLPKennung = bestandsItem.PlatzId) Then
                .HerkunftsLPKennung = bestandsItem.PlatzId

                ' Wert nur überschreiben, wenn bereits ein Platz-Parameter gesetzt ist
                If GetMdePosPlatzIdParameter(mdePos) <> 0 Then
                    SetMdePosPlatzIdParameter(mdePos, bestandsItem.PlatzId)
                End If
            End If

            If GetMdePosPlatzIdParameter(mdePos) = 0 Then
                SetMdePosPlatzIdParameter(mdePos, bestandsItem.PlatzId)
            End If

            For Each posRef As MdePositionReferenz In .MdePosReferenzen
                ' Wert muss erneuet ermittelt werden, da in einer Schleife mehrere Positionsreferenzen gefüllt werden
                ' und das Wissen der verwendeten Menge benötigt wird.
                ' Beispiel: 3 Mengeneinheiten sind zu vergeben aber es existieren 3 Referenzen mit je einer.
                ' Die Annahme setzt voraus, dass es genügend Mengeneinheiten in Positionsreferenzen gibt
                ' und somit nur erkannt werden muss, welche Einheiten bereits belegt wurden und welche noch frei sind.
                Dim mengeRotable As Decimal = posRef.MdePosRefChargen.Sum(Function(c) c.Menge)

                If mengeRotable >= posRef.MengeBasis Then Continue For

                ' Erkenne, welche Menge in die Referenzmenge fließen kann 
                ' Dazu muss geprüft werden, welche Menge in der Referenz noch Freiraum hat: Mengebasis - mengeRotable
                ' Die verwendete Menge kann demnach nicht größer als die noch verfügbare Menge sein
                Dim mengeActualRef As Decimal = Math.Min(mengeChargeFill - mengeActual, posRef.MengeBasis - mengeRotable)


                ' Ohne Menge wird die nächste Referenz abgehandelt
                If mengeActualRef <= 0 Then Continue For

                ' Charge der Referenz bestimmen bzw. anlegen
                Dim MdePosRefChargen As MdePositionRefCh = posRef.MdePosRefChargen.FirstOrDefault(Function(c) c.Charge = bestandsItem.Charge)

                If MdePosRefChargen Is Nothing Then
                    MdePosRefChargen = posRef.AddMdePositionCharge(bestandsItem.Charge)
                    MdePosRefChargen.Verfallsdatum = bestandsItem.Verfallsdatum
                End If

                ' Chargenmenge der Referenz erhöhen
                MdePosRefChargen.Menge += mengeActualRef

                mengeActual += mengeActualRef

                ' WENN zu vergebende Menge erschöpft THEN beenden
                If mengeActual >= mengeChargeFill Then Exit For
            Next
        End With

        Return mengeActual
    End Function

#End Region  ' Methoden


End Class
