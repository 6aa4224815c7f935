' Writes, deletes and reloads production feedback records of the partial Rueckmeldung class. Write
' either hands an erroneous non-dialog entry to the batch store, or saves the record directly and
' then updates the production order header, the order position, the article prices and, for type
' 6, the end-of-order data. Delete runs a type-specific reversal, removes the stored rows and then
' refreshes the same header and position data. LagerplatzzuordnungReadIn loads the location, batch
' and serial-number rows of the current record and batch into Lagerplaetze and publishes them in a
' shared dictionary keyed by the position handle. Clear resets the record, including the mandant,
' which the database methods need set again before they run.
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data.Devices.Main

Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.OfficeLine.Wawi.Tools

Imports Renlarex.OfficeLine.Wawi.LagerEngine

Imports Renlarex.OfficeLine.Data


Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag


Imports Renlarex.OfficeLine.Pps.SernrZuordnung

Partial Public Class Rueckmeldung

#Region " Fields "

#End Region

#Region "Funktionen"
  ''' <summary>
  ''' Die eigentliche Rückmeldung schreiben
  ''' </summary>
  ''' <returns></returns>
  Friend Function Write() As Boolean
    ' An entry goes to the batch store instead of being written only when it is not a dialog entry
    ' and errors have been collected; a failing SaveBatch is the only path on which Write returns
    ' False.
    If IstDialogErfassung = False AndAlso Errors IsNot Nothing AndAlso Errors.Count > 0 Then
      If Not SaveBatch() Then Return False
    Else
      ' Tool records (type 8) save their tool data first, unless SaveWerkzeug has been switched
      ' off; Clear sets it to True.
      If (RueckmeldungTyp = 8 And SaveWerkzeug) Then SaveRueckmeldungWerkzeug()

      ' Daten auf DB schreiben wenn kein Batch
      StatusBatch = Rueckmeldung.StatusBatchEnum.Neuanlage
      ' A direct write is not a batch entry, so the batch status is reset to new and the batch
      ' handle to 0 before SaveRueckmeldungPhysically runs and sees these values.
      BatchHandle = 0
      SaveRueckmeldungPhysically()
      ' The order header start data is refreshed only when MitFAKopfUpdate is set, and Clear
      ' leaves it False.
      If MitFAKopfUpdate Then FaBelegStartUpdate()

      ' The position update needs a real position handle (greater than 0) and is skipped for type
      ' 5.
      If BelegPositionsHandle > 0 AndAlso RueckmeldungTyp <> 5 Then FaPositionUpdate()

      'Artikelstamm Preisfelder updaten
      If RueckmeldungTyp = 7 Then
        ArtikelstammEinkaufspreiseUpdate()
      End If
      If RueckmeldungTyp = 6 Then
        ' Type 6 updates the order header end with False, whereas Delete makes the same call with
        ' True.
        FaKopfEndeUpdate(False)
        If IstEnde Then
          'Belegungen nur hier Löschen
          DispoForFaBelegClear()
          ' Dispositions and resource allocations are cleared and the serial number assignment is
          ' checked only when the order is marked as ended, and only after the header end update.
          RessourcenbelegungClear(True)

          SeriennummernZuordnungValidateOnEnde()
        End If

      End If

    End If
    Return True
  End Function

  ''' <summary>
  ''' Reverses a record in three steps: type-specific preparation, physical deletion, then the
  ''' refresh of order header and position. It returns False only when a type 2 or type 7 reversal
  ''' fails, or when a type 6 reversal fails while an Errors collection exists.
  ''' </summary>
  Friend Function Delete() As Boolean
    Select Case RueckmeldungTyp
      Case 2 'Material
        If Not DeleteRueckmeldungMaterial() Then Return False
      Case 7 'Verschnitt
        If Not DeleteRueckmeldungVerschnitt() Then Return False
      Case 8 'Werkzeug
        WerkzeugUpdate()
      Case 6 'Fertigmeldung
        ' A failed finish-report reversal aborts only if Errors exists; with Errors set to Nothing
        ' the deletion goes on.
        If Not DeleteRueckmeldungFertigmeldung() Then
          If Errors IsNot Nothing Then Return (False)
        End If
      Case 1 'Arbeitseinsatz
        ' Types 1 and 4 have no reversal step here. When Errors exists, a warning with code 6000
        ' is appended, and the deletion still proceeds.
        If Errors IsNot Nothing Then Errors.AppendError(6000, My.Resources.WarningBelegungen)
      Case 4 'Stillstand
        If Errors IsNot Nothing Then Errors.AppendError(6000, My.Resources.WarningBelegungen)
    End Select

    ' Runs for every type, including type 5 and unlisted types, which have no preparation step.
    DeleteRueckmeldungPhysically(0, False)

    Select Case RueckmeldungTyp
      ' Type 5 and unlisted types skip all follow-up updates, so their order header and position
      ' stay as they were.
      Case 1, 2, 4, 6, 7, 8
        If MitFAKopfUpdate Then FaBelegStartUpdate()
        If RueckmeldungTyp = 6 Then FaKopfEndeUpdate(True)
        If BelegPositionsHandle > 0 Then FaPositionUpdate()
    End Select

    ' if Rm EndeAusführen Recalc EK-Einzeln Fa-Pos
    If RueckmeldungTyp = 6 Then
      Dim recalc As Boolean = True
      ' For type 6 the single cost price is fetched again after the header and position updates
      ' and stored in EinstandspreisEinzeln.
      EinstandspreisEinzeln = EinstandspreisRecalcGet(recalc)
    End If
    Return True
  End Function

  ''' <summary>
  ''' Rebuilds Lagerplaetze from the location rows of this record and BatchHandle, ordered by short
  ''' name, and always returns True.
  ''' </summary>
  Private Function LagerplatzzuordnungReadIn() As Boolean

    ' State 0 means no position has been read yet. State 1 means one position exists and later
    ' rows must be merged into it because the LagerErweitert license is inactive. State 2 means at
    ' least one row has been merged.
    Dim lagerplaetzeState As Short
    Dim position As LagerPosition

    Dim query As String = "SELECT ELBELORPpsRueckmeldungenLager.*, ELBELORLagerplaetze.Kurzbezeichnung FROM ELBELORPpsRueckmeldungenLager WITH(Readuncommitted) LEFT JOIN ELBELORLagerplaetze WITH(Readuncommitted) ON ELBELORPpsRueckmeldungenLager.Mandant = ELBELORLagerplaetze.Mandant AND ELBELORPpsRueckmeldungenLager.PlatzID = ELBELORLagerplaetze.PlatzID " & _
      "WHERE ELBELORPpsRueckmeldungenLager.Mandant = " & _mandant.Id & " AND ELBELORPpsRueckmeldungenLager.RueckmeldungID = " & RueckmeldungsHandle & " AND ELBELORPpsRueckmeldungenLager.BatchID = " & BatchHandle.ToString & " " & _
      "ORDER BY ELBELORLagerplaetze.Kurzbezeichnung"
    Using reader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(query)
      Dim chargenEintrag As ChargenEintrag
      Dim sernrEintrag As SeriennummernEintrag
      Do While reader.Read()
        ' Without the license, each row after the first only adds its quantity to the first
        ' position. For example, rows with 5, 3 and 2 give one position with Menge 10 and state 2.
        If lagerplaetzeState > 0 Then
          position = Lagerplaetze(0)
          position.Menge += reader.GetDecimal("Menge")
          lagerplaetzeState = 2
        Else
          position = New LagerPosition()
          position.PlatzHandle = reader.GetInt32("PlatzID")
          ' PlatzID 0 gets the short name "*" instead of the joined Kurzbezeichnung.
          If position.PlatzHandle = 0 Then
            position.Kurzbezeichnung = "*"
          Else
            position.Kurzbezeichnung = reader.GetString("Kurzbezeichnung")
          End If

          position.Menge = reader.GetDecimal("Menge")
          position.LagerbuchungHandle = reader.GetInt32("LagerbuchungID")
          position.BestandBuchen = reader.GetDBBoolean("KZBestandBuchen")
          ' The stock flag is combined with Or, so one position with KZBestandBuchen set makes the
          ' record flag True; nothing here resets it.
          KennzeichenBestandBuchen = KennzeichenBestandBuchen Or position.BestandBuchen

          'Chargen
          query = "SELECT Charge,Menge,BestandsID FROM ELBELORPpsRueckmeldungenChargen WITH(Readuncommitted) " & _
            "WHERE Mandant = " & _mandant.Id & " AND RueckmeldungID = " & RueckmeldungsHandle & " AND BatchID = " & BatchHandle.ToString & " AND PlatzID = " & position.PlatzHandle
          ' Batches and serial numbers are filtered by the position's PlatzID. Their collections
          ' are created only when rows exist, so a position without any leaves them unset.
          Using chargenReader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(query, GenericReaderBehaviour.Firehose)
            If chargenReader.HasRows Then
              position.ChargenCollection = New ChargenEintragCollection
              ' Batch rows at any single location mark the whole record as batch-managed; serial
              ' numbers set IstNachweisPflichtig in the same way.
              Me.IstChargenPflichtig = True
            End If
            Do While chargenReader.Read
              chargenEintrag = New ChargenEintrag
              chargenEintrag.Charge = chargenReader.GetString("Charge")
              chargenEintrag.Menge = chargenReader.GetDecimal("Menge")
              chargenEintrag.BestandsHandle = chargenReader.GetInt32("BestandsID")
              position.ChargenCollection.Add(chargenEintrag)
            Loop
          End Using


          query = "SELECT Seriennummer FROM ELBELORPpsRueckmeldungenSerienNr WITH(Readuncommitted) " & _
            "WHERE Mandant = " & _mandant.Id & " AND RueckmeldungID = " & RueckmeldungsHandle & " And BatchID = " & BatchHandle.ToString & " And PlatzID = " & position.PlatzHandle
          Using sernrReader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(query, GenericReaderBehaviour.Firehose)
            If sernrReader.HasRows Then
              position.SeriennummernEintraege = New SeriennummernEintragCollection
              Me.IstNachweisPflichtig = True
            End If
            Do While sernrReader.Read
              sernrEintrag = New SeriennummernEintrag
              sernrEintrag.Seriennummer = sernrReader.GetString("Seriennummer")
              position.SeriennummernEintraege.Add(sernrEintrag)
            Loop
          End Using

          If Me.Lagerplaetze Is Nothing Then Me.Lagerplaetze = New LagerPositionCollection
          ' Positions are keyed by short name. The first one added sits at index 0, which the
          ' merge branch and the state-2 block read.
          Me.Lagerplaetze.Add(position, position.Kurzbezeichnung)
          ' The license is checked only after the first position, so state 1 is set at most once.
          If lagerplaetzeState = 0 AndAlso Not _mandant.IsLicenseTokenActive("LagerErweitert") Then lagerplaetzeState = 1
        End If
      Loop
    End Using


    'Das ist neu. Mit Menge und Seriennr je Platz ist kein Nachweis mehr nach Lagerplätzen möglich. Wird aber für die Berechnung des
    'Bestandes/Außerdienst benötigt, Das hat bisher immer funktioniert, bei meheren Plätzen haut es nicht mehr hin. Deshalb wird zusätzlich noch
    'ein Datendatz mit Charge/Menge und nur dem ersten Lagerplatz gemerkt.
    If lagerplaetzeState = 2 Then
      ' Merged rows lose their per-location batches and serials. The first position therefore gets
      ' batch quantities summed over all locations, and every serial number of the record without
      ' a PlatzID filter.
      position = Lagerplaetze(0)
      query = "SELECT Charge,Sum(Menge) as SumMenge " & _
        " FROM ELBELORPpsRueckmeldungenChargen WITH(Readuncommitted) " & _
        "WHERE Mandant = " & _mandant.Id & " AND RueckmeldungID = " & RueckmeldungsHandle & " AND BatchID = " & BatchHandle.ToString & _
        " GROUP BY Charge"
      Using chargenReader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(query, GenericReaderBehaviour.Firehose)
        ' If the sum query returns no rows, the collection read for the first location is left as
        ' it was.
        If chargenReader.HasRows Then
          position.ChargenCollection = New ChargenEintragCollection
        End If
        Dim chargenEintrag As ChargenEintrag
        Do While chargenReader.Read
          chargenEintrag = New ChargenEintrag
          chargenEintrag.Charge = chargenReader.GetString("Charge")
          ' Summed entries carry no BestandsHandle, unlike the per-location entries read in the
          ' loop.
          chargenEintrag.Menge = chargenReader.GetDecimal("SumMenge")
          position.ChargenCollection.Add(chargenEintrag)
        Loop
      End Using

      query = "SELECT Seriennummer FROM ELBELORPpsRueckmeldungenSerienNr WITH(Readuncommitted) " & _
        "WHERE Mandant = " & _mandant.Id & " AND RueckmeldungID = " & RueckmeldungsHandle & " AND BatchID = " & BatchHandle.ToString
      Using sernrReader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(query, GenericReaderBehaviour.Firehose)
        If sernrReader.HasRows Then
          position.SeriennummernEintraege = New SeriennummernEintragCollection
        End If
        Dim sernrEintrag As SeriennummernEintrag
        Do While sernrReader.Read
          sernrEintrag = New SeriennummernEintrag
          sernrEintrag.Seriennummer = sernrReader.GetString("Seriennummer")
          position.SeriennummernEintraege.Add(sernrEintrag)
        Loop
      End Using
    End If


    'Relationen setzen
    If Globals.LagerPositionCollection Is Nothing Then
      Globals.LagerPositionCollection = New Dictionary(Of String, LagerPositionCollection)
    End If

    ' Any existing entry for this position handle is removed before the add, so a repeated read-in
    ' replaces the earlier locations. The handle serves as the String key.
    If Globals.LagerPositionCollection.ContainsKey(BelegPositionsHandle) Then
      Globals.LagerPositionCollection.Remove(BelegPositionsHandle)
    End If
    Globals.LagerPositionCollection.Add(BelegPositionsHandle, Lagerplaetze)

    Return True
  End Function

  ''' <summary>
  ''' Not every default is zero or empty. MitPausenabzug, CreateRueckmeldungenSubAuto, SaveWerkzeug,
  ''' IstManuellGebucht, IstExternerAufruf, IstDialogErfassung and LohnKostenArbeitsplatzGet start
  ''' True. UmrechnungsfaktorLme, ArbeitsplatzanteilFaktor and LohnanteilFaktor start at 1.
  ''' </summary>
  Private Sub Clear()
    ' The mandant is dropped as well, so LagerplatzzuordnungReadIn and the write paths need it
    ' assigned again.
    _mandant = Nothing
    RueckmeldungsHandle = 0
    RueckmeldungTyp = 0
    BelegHandle = 0
    BelegPositionsHandle = 0
    Arbeitsplatznummer = String.Empty
    Mitarbeiternummer = String.Empty
    Artikelnummer = String.Empty
    Werkzeugnummer = String.Empty
    IstEinmalpreis = False
    IstRuesten = False
    DatumZeitStart = DateTime.MinValue
    DatumZeitEnde = DateTime.MinValue
    Menge = 0.0
    MengeGut = 0.0
    Zusatztext = String.Empty
    LagerJobHandle = 0
    LagerbuchungsHandle = 0
    RueckmeldungsHandleVerursacher = 0
    Status = 0
    Meldung = String.Empty
    LieferantKonto = String.Empty
    ArbeitsplatzKostenRuestenIst = 0.0
    ArbeitsplatzKostenBetriebIst = 0.0
    LohnKostenRuestenIst = 0.0
    LohnKostenBetriebIst = 0.0
    ArbeitsplatzKostenRuestenGesamtIst = 0.0
    ArbeitsplatzKostenBetriebGesamtIst = 0.0
    LohnKostenRuestenGesamtIst = 0.0
    LohnKostenBetriebGesamtIst = 0.0
    EinzelpreisIst = 0.0
    GesamtpreisIst = 0.0
    IstEinzelpreisManuell = False
    Wkz = String.Empty
    Stillstandnummer = String.Empty
    Zusatzkosten = 0.0
    Pause = 0.0
    MitPausenabzug = True
    MitPausenAbzugArbeitsplatz = False
    Projektnummer = String.Empty
    SchwundMenge = 0.0
    MandantenJahr = 0
    LagerplatzHandle = 0
    HatLagerplatzzuordnung = False
    CreateRueckmeldungenSubAuto = True ' immer einen untergeordneten Datensatz anlegen
    AuspraegungsHandle = 0
    LagerJob = Nothing
    IstFremdfertigungAuftrag = False
    _lagerplaetze = Nothing
    EinstandspreisEinzeln = 0.0
    _bag = Nothing
    SaveWerkzeug = True
    IstChargenPflichtig = False
    IstNachweisPflichtig = False
    KennzeichenBestandBuchen = False
    Entnahmeverfahren = String.Empty
    NksBasis = 0
    NksLager = 0
    UmrechnungsfaktorLme = 1D
    MitLagerfuehrung = False
    ArbeitsplatzanteilFaktor = 1D
    LohnanteilFaktor = 1D
    IstManuellGebucht = True ' Flag ob manuell gebucht oder Erzeugung aus Stack in Pps unter BS
    Referenz = String.Empty
    MitFAKopfUpdate = False
    SerienNummerZuordnung = Nothing
    ' The creation and change timestamps are set to the current time instead of being cleared.
    DatumErstellt = Now
    DatumGeaendert = Now
    UserErstellt = String.Empty
    UserGeaendert = String.Empty
    StatusBatch = StatusBatchEnum.Neuanlage
    BatchHandle = 0
    IstExternerAufruf = True 'Zunächst generell auf True, da bisher immer gebucht wird.
    ' Because IstDialogErfassung defaults to True, Write takes the direct-save path even when
    ' errors exist, until a caller sets it to False.
    IstDialogErfassung = True 'Ermitteln ob Dialogerfassung und nicht Schnelleinstieg
    LohnKostenArbeitsplatzGet = True 'Gibt an ob die Lohnkosten arbeitsplatzbezogen berechnet werden sollen

  End Sub


#End Region

End Class
