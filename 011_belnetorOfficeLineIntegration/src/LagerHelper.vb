' Turns an item's stock at a storage place into bookings and saves them. GetLagerPosBestand reads
' the place's stock rows into one summed position. CreateLagerPlatzBuchung turns such a position
' into a booking for a movement type, and GetNewLagerJob supplies the job that groups bookings.
' SaveBuchungen then saves the bookings one by one and counts successes and failures. While
' saving, LagerbuchungDefaultReply_MessageBox answers the engine's prompts, so no dialog waits for
' a user.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Core.Tools

Public Class LagerHelper
  ''' <summary>
  ''' Gives fixed answers to five message numbers: Yes for 42700, 41034 and 42703, and No for 41183
  ''' and 41184. Any other number leaves e.Result as the sender set it.
  ''' </summary>
  Public Shared Sub LagerbuchungDefaultReply_MessageBox(ByVal sender As Object, ByVal e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
    Select Case e.MessageNumber
      Case 42700
        e.Result = CShort(MsgBoxResult.Yes)
      Case 41034
        e.Result = CShort(MsgBoxResult.Yes)
      Case 41183
        e.Result = CShort(MsgBoxResult.No)
      Case 41184
        e.Result = CShort(MsgBoxResult.No)
      Case 42703
        e.Result = CShort(MsgBoxResult.Yes)
    End Select
  End Sub

  ''' <summary>
  ''' Fetches the stock rows filtered by Mandant, PlatzID, Artikelnummer and AuspraegungID, and sums
  ''' their Bestand into Menge. For example, rows of 3 and 5 give Menge 8. Each row's charges are
  ''' passed into one collection through Extensions.ChargenEintragCollection.Merge. Serial numbers
  ''' are appended as they come. With no rows the result has Menge 0 and empty collections.
  ''' </summary>
  Public Shared Function GetLagerPosBestand(man As Mandant, artikelHelper As ArtikelHelperOL, platzId As Integer) As LagerPositionWithArtikel
    Dim bestEntities As LagerplatzbestaendeSet

    Dim bestParams As New QueryParameterList
    bestParams.AddClauseParameter("Mandant", man.Id)
    bestParams.AddClauseParameter("PlatzID", platzId)
    bestParams.AddClauseParameter("Artikelnummer", artikelHelper.Artikelnummer)
    bestParams.AddClauseParameter("AuspraegungID", artikelHelper.AuspraegungId)
    bestEntities = LagerplatzbestaendeSet.Fetch(man.MainDevice.Entities.Adapter, bestParams)

    Dim lagerpos = New LagerPositionWithArtikel()
    lagerpos.Artikelnummer = artikelHelper.Artikelnummer
    lagerpos.AuspraegungId = artikelHelper.AuspraegungId

    lagerpos.PlatzHandle = platzId
    ' The short label comes from the engine's own Wawi.Tools.LagerHelper, not from this class.
    lagerpos.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, platzId)

    lagerpos.ChargenCollection = New ChargenEintragCollection()
    lagerpos.SeriennummernEintraege = New SeriennummernEintragCollection()

    For Each bestand As LagerplatzbestaendeItem In bestEntities
      lagerpos.Menge += bestand.Bestand
      For Each charge As LagerplatzbestaendeChargenItem In bestand.RelatedLagerplatzbestaendeChargen
        Extensions.ChargenEintragCollection.Merge(lagerpos.ChargenCollection, New ChargenEintrag() With {.Charge = charge.Charge, .Menge = charge.Menge})
      Next
      For Each serNr As LagerplatzbestaendeSerienNrItem In bestand.RelatedLagerplatzbestaendeSerienNr
        lagerpos.SeriennummernEintraege.Add(New SeriennummernEintrag() With {.Seriennummer = serNr.Seriennummer})
      Next
    Next
    ' MengeBasis is derived once from the summed Menge in the stock unit, after all rows are
    ' added.
    lagerpos.MengeBasis = artikelHelper.GetMengeBasis(lagerpos.Menge, ArtikelMengenart.LagerMengenart)
    Return lagerpos
  End Function

  ''' <summary>
  ''' Builds an unsaved booking (handle 0) dated AppDate and checks it before returning. An invalid
  ''' combination of movement type and places throws an OfficeLineException instead of returning.
  ''' </summary>
  Public Shared Function CreateLagerPlatzBuchung(man As Mandant, artikelHelper As ArtikelHelperOL, lagerpos As LagerPosition, lagerbewegungsart As String, referenz As String, herkunftlagerplatz As Integer, zielLagerplatz As Integer) As belnetorLagerplatzBuchung
    Dim lagerbuchung = New belnetorLagerplatzBuchung(man, BasicFunctions.AppDate, BasicFunctions.ManJahr)
    lagerbuchung.Lagerbewegungsart = New Lagerbewegungsart(man, BasicFunctions.AppDate)
    lagerbuchung.Lagerbewegungsart.Bewegungsart = lagerbewegungsart
    If String.IsNullOrWhiteSpace(lagerbuchung.Bewegungsart) Then lagerbuchung.Bewegungsart = lagerbewegungsart

    ' The movement type's Wirkung decides which places are set. A value below 0 sets only the
    ' origin, above 0 only the target, and 0 sets both.
    If lagerbuchung.Lagerbewegungsart.Wirkung <= 0 Then
      lagerbuchung.HerkunftsLagerPlatz = New Lagerplatz(man, BasicFunctions.AppDate)
      lagerbuchung.HerkunftsLagerPlatz.PlatzHandle = herkunftlagerplatz
    End If

    If lagerbuchung.Lagerbewegungsart.Wirkung >= 0 Then
      lagerbuchung.ZielLagerPlatz = New Lagerplatz(man, BasicFunctions.AppDate)
      lagerbuchung.ZielLagerPlatz.PlatzHandle = zielLagerplatz
    End If

    lagerbuchung.BuchungsHandle = 0
    lagerbuchung.Referenz = referenz
    lagerbuchung.Bewegungsdatum = BasicFunctions.AppDate
    lagerbuchung.Artikelnummer = artikelHelper.Artikelnummer
    lagerbuchung.AuspraegungsHandle = artikelHelper.AuspraegungId
    lagerbuchung.MengeBasis = lagerpos.MengeBasis
    lagerbuchung.MengeLager = artikelHelper.GetMenge(lagerpos.MengeBasis, ArtikelMengenart.LagerMengenart)
    ' Cost is the last purchase price times the base quantity, and the unit price is that cost
    ' divided by the stock quantity. For example, a price of 2.5 and MengeBasis 4 give 10; with
    ' MengeLager 2 the unit price is 5. A stock quantity of 0 leaves Einzelpreis untouched.
    lagerbuchung.Einstandspreis = artikelHelper.GetLetzterMEK() * lagerpos.MengeBasis
    If lagerbuchung.MengeLager <> 0 Then
      lagerbuchung.Einzelpreis = lagerbuchung.Einstandspreis / lagerbuchung.MengeLager
    End If

    ' Serial numbers and charges are attached only when the item's flag bit requires them to be
    ' recorded. Otherwise the booking carries neither collection.
    If (BitOperations.IsTrue(artikelHelper.Nachweispflicht, NachweispflichtigkeitEnum.DerNachweisMussErfasstWerden)) Then
      lagerbuchung.SerienNummernPflichtigkeit = True
      lagerbuchung.SerienNummernCollection = lagerpos.SeriennummernEintraege
    End If

    If (BitOperations.IsTrue(artikelHelper.Chargenpflicht, ChargenpflichtigkeitEnum.DieChargengruppeMussErfasstWerden)) Then
      lagerbuchung.ChargenPflichtigkeit = True
      lagerbuchung.ChargenCollection = lagerpos.ChargenCollection
    End If

    ' For outgoing movements and transfers, when the item has no removal method, the whole stock
    ' quantity is taken from the stock with handle 0.
    If lagerbuchung.Lagerbewegungsart.IstAbgang Or lagerbuchung.Lagerbewegungsart.IstUmbuchung Then
      Dim lagerFuncs = New LagerFunctions(man, BasicFunctions.AppDate, BasicFunctions.ManJahr)
      If String.IsNullOrEmpty(lagerFuncs.Entnahmeverfahren(lagerbuchung.Artikelnummer)) Then
        lagerbuchung.AbbuchBestand.BestandsHandle = 0
        lagerbuchung.AbbuchBestand.Abbuchmenge = lagerbuchung.MengeLager
      End If
    End If

    validateLagerplatzBuchung(lagerbuchung)
    Return lagerbuchung
  End Function

  ''' <summary>
  ''' Validiert das Lagerbuch
  ''' </summary>
  Private Shared Function validateLagerplatzBuchung(lagerBuchung As belnetorLagerplatzBuchung) As Boolean
    ' All missing-place errors are collected before throwing, so one exception lists every
    ' problem. A place handle below 1 counts as missing. Zugang needs a target, Abgang an origin,
    ' and Umbuchung both.
    Dim appState = New ApplicationStateInfo()
    'Lager Informationen muss bei Buchung vorhanden sein
    If (lagerBuchung.Lagerbewegungsart.IstZugang) Then
      If lagerBuchung.ZielLagerPlatz.PlatzHandle < 1 Then
        'ZielLagerPLatz wird anscheinend benötigt
        appState.AppendError(25020, My.Resources.Resources.ErrorZielLagerPlatzInvalid)
      End If
    ElseIf lagerBuchung.Lagerbewegungsart.IstAbgang Then
      If lagerBuchung.HerkunftsLagerPlatz.PlatzHandle < 1 Then
        appState.AppendError(25020, My.Resources.Resources.ErrorHerkunftsLagerPlatzInvalid)
      End If
    ElseIf lagerBuchung.Lagerbewegungsart.IstUmbuchung Then
      If lagerBuchung.ZielLagerPlatz.PlatzHandle < 1 Then
        appState.AppendError(25020, My.Resources.Resources.ErrorZielLagerPlatzInvalid)
      End If
      If lagerBuchung.HerkunftsLagerPlatz.PlatzHandle < 1 Then
        appState.AppendError(25020, My.Resources.Resources.ErrorHerkunftsLagerPlatzInvalid)
      End If
    End If
    If appState.NumberOfErrors > 0 Then
      Throw New OfficeLineException(appState.GetDescriptionSummary)
    End If
    Return True
  End Function

  ''' <summary>
  ''' Creates a job dated belegdatum for the logged-in user's name, carrying the given standard
  ''' text.
  ''' </summary>
  Public Shared Function GetNewLagerJob(man As Mandant, belegdatum As Date, belegJahr As Short, standartText As String) As LagerJob
    Dim lagerjob = New LagerJob(man, belegdatum, belegJahr)
    With lagerjob
      .Erfassungsdatum = belegdatum
      .Benutzer = man.Benutzer.Name
      .Standardtext = standartText
    End With
    Return lagerjob
  End Function

  ''' <summary>
  ''' Throws ArgumentNullException when lagerjob is Nothing. The first booking that fails ends the
  ''' sub, so later bookings are not tried. saved and failed count only the bookings reached and are
  ''' added to, not reset.
  ''' </summary>
  Public Shared Sub SaveBuchungen(man As Mandant,
                                  lagerjob As LagerJob,
                                  buchungen As List(Of belnetorLagerplatzBuchung),
                                  errors As ApplicationStateInfo,
                                  trotzWarnungSpeichern As Boolean,
                                  Optional ByRef saved As Integer = 0,
                                  Optional ByRef failed As Integer = 0)

    If lagerjob Is Nothing Then
      Throw New ArgumentNullException("LagerJob")
    End If
    For Each lagerbuchung As belnetorLagerplatzBuchung In buchungen
      ' A reference longer than 31 characters is rejected before any save is attempted.
      If Not String.IsNullOrWhiteSpace(lagerbuchung.Referenz) AndAlso lagerbuchung.Referenz.Length > 31 Then
        Dim text = String.Format("Lagerbuchung Referenz: '{0}' zu lang. Max. 31 Zeichen.", lagerbuchung.Referenz)
        lagerbuchung.Errors.AppendError(25020, text)
        errors.AppendError(25020, String.Format("Lagerbuchung speichern fehlgeschlagen: {0}", lagerbuchung.Errors.GetDescriptionSummary))
        failed += 1
        Exit Sub
      End If

      ''um die Meldungen zu beschleunigen
      If lagerbuchung.Message Is Nothing Then
        lagerbuchung.Message = New Renlarex.OfficeLine.Wawi.Basic.Message()
        AddHandler lagerbuchung.Message.MessageBox, AddressOf LagerbuchungDefaultReply_MessageBox
      End If

      ' Stores the job handle on the booking under the key belnetorLagerJobID.
      lagerbuchung.GarritixProperties.IntegerValues("belnetorLagerJobID") = lagerjob.JobHandle

      ' A failed save is reported as an error when the booking holds errors, otherwise as a
      ' warning. Either way it counts as failed and stops the loop.
      If Not lagerbuchung.Save(lagerbuchung.HerkunftsLagerPlatz, lagerbuchung.ZielLagerPlatz, lagerjob, trotzWarnungSpeichern, False, True, True, False) Then
        If lagerbuchung.Errors.NumberOfErrors > 0 Then
          errors.AppendError(25020, String.Format("Lagerbuchung speichern fehlgeschlagen: {0}", lagerbuchung.Errors.GetDescriptionSummary))
          failed += 1
        Else
          errors.AppendWarning(25020, String.Format("Lagerbuchung fehlgeschlagen: {0}", lagerbuchung.Errors.GetDescriptionSummary))
          failed += 1
        End If
        Exit Sub
      End If

      ' A save that succeeds but leaves any entry in the booking's Errors is reported as a warning
      ' and counted as failed.
      If lagerbuchung.Errors.Count > 0 Then
        errors.AppendWarning(25020, String.Format("Lagerbuchung fehlgeschlagen: {0}", lagerbuchung.Errors.GetDescriptionSummary))
        failed += 1
      Else
        saved += 1
      End If
    Next
  End Sub

End Class
