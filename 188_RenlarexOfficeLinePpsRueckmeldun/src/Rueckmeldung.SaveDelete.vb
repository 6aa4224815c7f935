' Saves and deletes a Rueckmeldung record for the production document given by BelegHandle, and
' refuses both when that document is flagged IstBeendet in ELBELORPpsFaBelege. Both methods call
' GARRITIX hooks around the work, and a hook can veto through a CancelSave or CancelDelete value
' in the shared _bag. The writes go through the shared Globals.RueckmeldungenBatchlauf. The record
' is queued with SavedAdd or DeletedAdd, and only when IstExternerAufruf is set do these methods
' create the batch objects themselves and run the batch's Save or Delete, optionally inside a
' transaction on the second connection. Failures are collected in Errors, and non-dialog external
' calls fall back to SaveBatch.
Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager
Imports Renlarex.OfficeLine.Pps.Pelriro

Partial Public Class Rueckmeldung

#Region " Variables "

#End Region

#Region " Functions "

  ''' <summary>
  ''' Returns True only after the type-specific save, both veto checks, the batch save (for external
  ''' calls) and the AfterSave hook have passed. On any exception it rolls back a transaction it
  ''' opened, then returns SaveBatch's result for non-dialog external calls or False otherwise. A
  ''' missing _mandant throws before the Try, so the caller gets that exception directly, with no
  ''' rollback and no SaveBatch fallback.
  ''' </summary>
  Public Function Save(ByVal withTransaction As Boolean, ByVal doFAKopfUpdate As Boolean, ByVal istDialogErfassung As Boolean) As Boolean

		'TFS 766 (Pps): Da in der veralterten Batchverarbeitung das Problem aufgetreten, dass sich einige Rüchmeldepositionen gegenseitig überschrieben haben, 
		'wurde hier ein Semaphor realisiert, damit immer nur ein Beleg zum Erstellen der Buchungen sequentiell ausgeführt werden kann. 
		'Der Parameter kann wahlweise über den Eintrag in den Systemeinstellungen aktiviert oder deaktiviert werden. 
    Dim semaphore As Semaphore = Nothing
    ' TransActive records that this call began the transaction, so the catch block rolls back only
    ' a transaction opened here and still uncommitted.
    Dim TransActive As Boolean
    Errors.Clear()

    _istDialogErfassung = istDialogErfassung

    _isInSaveProcess = True

    _mitFAKopfUpdate = doFAKopfUpdate

    Status = 0

    If _mandant Is Nothing Then
      Errors.AppendError(5044, My.Resources.ErrorMissingMandantFormat(System.Reflection.MethodBase.GetCurrentMethod.Name))
      Throw New RueckmeldungOfficeLineException(My.Resources.ErrorMissingMandantFormat(System.Reflection.MethodBase.GetCurrentMethod.Name))
    End If


    ' The finished-document check and every later failure throw into the catch below, so a
    ' finished document (5037) also reaches the SaveBatch fallback for non-dialog external calls.
    Try
      'FAKopf ermitteln
      If _mandant.MainDevice.Lookup.GetBoolean("IstBeendet", "ELBELORPpsFaBelege", "Mandant = " & CInt(_mandant.Id) & " AND BelID = " & CStr(BelegHandle), False) Then
        Errors.AppendError(5037, My.Resources.ErrorFaEndedFormat(BelegHandle))
        Throw New RueckmeldungOfficeLineException(5037, System.Reflection.MethodBase.GetCurrentMethod.Name)

      End If

      ' For external calls the batch, the stock-posting batch and the position dictionary are
      ' created fresh on each Save. Other callers must have set up Globals.RueckmeldungenBatchlauf
      ' beforehand, because SavedAdd below uses it unconditionally.
      If IstExternerAufruf Then
        'allgemeiner Lagerbuchungs Batchlauf wird GENAU 1 MAL instanziert,also auch hier bei der Rückmeldungsserialisierung nicht mehrfach initialisieren
        Globals.RueckmeldungenBatchlauf = New Batchlauf
        Globals.RueckmeldungenBatchlauf.Init(_mandant)

        Globals.LagerbuchungBatchlauf = New Wawi.LagerEngine.LagerbuchungBatchlauf
        Globals.LagerbuchungBatchlauf.Initialize(False, True, True, True)

        Globals.LagerPositionCollection = New Dictionary(Of String, Wawi.LagerEngine.LagerPositionCollection)

      End If

      ' A zero handle means a new record, which draws its number from GetTan for
      ' ELBELORPpsRueckmeldungen. A nonzero handle marks an edit: the status becomes Aendern,
      ' DeleteRueckmeldung runs first, and its failure aborts with 5004.
      If RueckmeldungsHandle = 0 Then
        RueckmeldungsHandle = _mandant.MainDevice.GetTan("ELBELORPpsRueckmeldungen", _mandant.Id)

      Else
        StatusBatch = StatusBatchEnum.Aendern
        If Not DeleteRueckmeldung() Then
          Throw New RueckmeldungOfficeLineException(5004)
        End If
      End If
      Projektnummer = Tools.ProjektnummerGetFromFA(BelegHandle, _mandant)

      'GARRITIX FKMeld aufrufen (neu vor dem Speichern) Rueckmeldung
      If _bag Is Nothing Then _bag = New ParameterBag
      _bag.ObjectValues("Rueckmeldung") = Me
      _bag.ShortValues("CancelSave") = 0 'hier kann ein GARRITIX per Reference das Speichern unterbinden
      If Not _mandant.ExecuteGARRITIX(GarritixListId.FKMeld_SaveStart, New GarritixContextParameterBag(_bag)) Then
        Errors.AppendError(6932, My.Resources.ErrorGARRITIX)
        Throw New ExecuteGarritixOfficeLineException(System.Enum.GetName(GetType(GarritixListId), GarritixListId.FKMeld_SaveStart))
      End If
      ' CancelSave is reset to 0 before each hook, so a value left by an earlier hook cannot
      ' cancel this one. Any nonzero value, read through CBool, aborts with the same 6932 error as
      ' a failed hook call.
      If _bag.ExistParameter("CancelSave") AndAlso CBool(_bag.ShortValues("CancelSave")) Then
        Errors.AppendError(6932, My.Resources.ErrorGARRITIX)
        Throw New ExecuteGarritixOfficeLineException(System.Enum.GetName(GetType(GarritixListId), GarritixListId.FKMeld_SaveStart))
      End If

      ' The type decides which Save routine prepares the data. Notiz prepares nothing here, and an
      ' unknown type records 5932 and aborts with 5002.
      Select Case RueckmeldungTyp
        Case RueckmeldungTypEnum.Artikelentnahme
          SaveRueckmeldungArtikelentnahme()

        Case RueckmeldungTypEnum.Verschnitt
          SaveRueckmeldungVerschnitt()

        Case RueckmeldungTypEnum.Arbeitsplatz 'Zeit-Rückmeldung

          ' New DateTime equals DateTime.MinValue, meaning unset. Today carries a 00:00 time, so a
          ' time feedback with neither date set gets start and end both at today's midnight.
          If DatumZeitStart = New DateTime Then
            DatumZeitStart = Today
          End If

          If DatumZeitEnde = New DateTime Then
            DatumZeitEnde = Today
          End If

          SaveRueckmeldungArbeitsplatz()

        Case RueckmeldungTypEnum.Kosten 'Kosten-Rückmeldung
          SaveRueckmeldungKosten()

        Case RueckmeldungTypEnum.FremdfertigungAbgeschlossen 'Fremdfertigung abgeschlossen
          SaveRueckmeldungFremdfertigung()

        Case RueckmeldungTypEnum.StillstandZurueckgesetzt
          SaveRueckmeldungStillstand()

        Case RueckmeldungTypEnum.Notiz
          'do noting will be done at save and serialise

        Case RueckmeldungTypEnum.Fertigungsmeldung
          SaveRueckmeldungFertigungmeldung()

        Case Else
          Errors.AppendError(5932, My.Resources.ErrorMissingRueckmeldungTypFormat(RueckmeldungTyp, System.Reflection.MethodBase.GetCurrentMethod.Name))
          Throw New RueckmeldungOfficeLineException(5002, System.Reflection.MethodBase.GetCurrentMethod.Name)

      End Select

      If _bag Is Nothing Then _bag = New ParameterBag
      _bag.ObjectValues("Rueckmeldung") = Me
      _bag.ShortValues("CancelSave") = 0 'hier kann ein GARRITIX per Reference das Speichern unterbinden
      If Not _mandant.ExecuteGARRITIX(GarritixListId.FKMeld_BeforeSave, New GarritixContextParameterBag(_bag)) Then
        Errors.AppendError(6932, My.Resources.ErrorGARRITIX)
        Throw New ExecuteGarritixOfficeLineException(System.Enum.GetName(GetType(GarritixListId), GarritixListId.FKMeld_BeforeSave))
      End If
      If _bag.ExistParameter("CancelSave") AndAlso CBool(_bag.ShortValues("CancelSave")) Then
        Errors.AppendError(6932, My.Resources.ErrorGARRITIX)
        Throw New ExecuteGarritixOfficeLineException(System.Enum.GetName(GetType(GarritixListId), GarritixListId.FKMeld_BeforeSave))
      End If

      ' The record is queued on every call. For non-external calls nothing in this method writes
      ' the queued batch.
      Globals.RueckmeldungenBatchlauf.SavedAdd(Me)


      _mandant.MainDevice.Use2ndConnection = True

      If IstExternerAufruf Then ' externen Aufruf annnehmen, jemand der kein Dialog ist nimmt eh unseren Batch
        ' With the -1 setting, external saves are serialized through numbered semaphores named
        ' "Beleg speichern 1", "Beleg speichern 2" and so on.
        If _mandant.PropertyManager.PropertiesAllUsers.AuftragsbearbeitungSequentielleSpeicherung = -1 Then
          Const semaphoreName As String = "Beleg speichern "
          Dim currentSemaNumber = 0
          ' Trace: if numbers 1 and 2 are held elsewhere, this loop ends holding 3. The walk below
          ' then polls every 100 ms for 2 and releases 3, then polls for 1 and releases 2, so the
          ' call always ends holding number 1 before it writes.
          Do
            currentSemaNumber += 1
            semaphore = _mandant.MultiUserServiceMain.AquireSemaphore("Beleg", semaphoreName & currentSemaNumber, SemaphoreLockMode.UseIt)
          Loop While semaphore.Failed

          'alle kleineren Nummern sperren um Verklemmungen zu vermeiden
          While currentSemaNumber > 1
            currentSemaNumber -= 1
            Dim semaphore2 As Semaphore
            Do
              System.Threading.Thread.Sleep(100)
              semaphore2 = _mandant.MultiUserServiceMain.AquireSemaphore("Beleg", semaphoreName & currentSemaNumber, SemaphoreLockMode.UseIt)
            Loop While semaphore2.Failed
            ' The higher number is released only after the lower one is held, so this call is
            ' never without a semaphore between steps.
            If Not semaphore Is Nothing Then semaphore.Dispose()
            semaphore = Nothing
            semaphore = semaphore2
            semaphore2 = Nothing
          End While
        End If
        ' The transaction covers only the batch save; the type-specific work above and the
        ' AfterSave hook below run outside it.
        If withTransaction Then
          _mandant.MainDevice.Use2ndConnection = True
          _mandant.MainDevice.GenericConnection.BeginTransaction()
          TransActive = True
        End If


        ' A False result with a missing or empty Errors list does not throw. Otherwise each batch
        ' error is copied as a Failure under this method's name, and 5007 is raised.
        If Not Globals.RueckmeldungenBatchlauf.Save() AndAlso Not Globals.RueckmeldungenBatchlauf.Errors Is Nothing AndAlso Globals.RueckmeldungenBatchlauf.Errors.Count <> 0 Then
          For Each ErrorItem As ApplicationStateInfoItem In Globals.RueckmeldungenBatchlauf.Errors
            Errors.Add(New ApplicationStateInfoItem(ErrorItem.Number, ErrorItem.Description, System.Reflection.MethodBase.GetCurrentMethod.Name, ApplicationStateSeverity.Failure))
          Next
          Throw New RueckmeldungOfficeLineException(5007)
        End If
        If withTransaction And TransActive Then
          _mandant.MainDevice.GenericConnection.CommitTransaction()
          TransActive = False
        End If
      End If

      If _bag Is Nothing Then _bag = New ParameterBag
      _bag.ObjectValues("Rueckmeldung") = Me
      ' AfterSave runs after the commit, and TransActive is already False then, so a failing hook
      ' no longer rolls the batch save back.
      If Not _mandant.ExecuteGARRITIX(GarritixListId.FKMeld_AfterSave, New GarritixContextParameterBag(_bag)) Then
        Errors.AppendError(6932, My.Resources.ErrorGARRITIX)
        Throw New ExecuteGarritixOfficeLineException(System.Enum.GetName(GetType(GarritixListId), GarritixListId.FKMeld_AfterSave))
      End If

      ' Drops the stock positions collected during this save, which the catch and finally paths
      ' also do.
      Globals.LagerPositionCollection = Nothing

      Return True


    Catch ex As Exception

      'sicherstellen, dass die anderen Fehler nicht verschluckt werden

      If Not TypeOf (ex) Is RueckmeldungOfficeLineException Then
        ' Foreign exceptions always add 5000 with their message. A RueckmeldungOfficeLineException
        ' is added only when no step recorded a more specific error first.
        Errors.AppendError(5000, My.Resources.ErrorRueckmeldungSaveFormat(Err.Number, ex.Message))
      ElseIf (Errors.IsEmpty()) Then
        Errors.AppendException(ex)
      End If


      If withTransaction And TransActive Then
        _mandant.MainDevice.GenericConnection.RollbackTransaction()
      End If

      ' All other failures leave the Try without a Return and so yield False, the Boolean default.
      If Not IstDialogErfassung And IstExternerAufruf Then
        Globals.LagerPositionCollection = Nothing
        Return SaveBatch()
      End If

    Finally
      ' The semaphore is released in Finally, so it is given up on success, on failure and on the
      ' SaveBatch return alike.
      If withTransaction Then _mandant.MainDevice.Use2ndConnection = False
      If IstExternerAufruf Then 'externen Aufruf annnehmen, jemand der kein Dialog ist nimmt eh unseren Batch
        If Not semaphore Is Nothing Then
          Globals.LagerPositionCollection = Nothing
          semaphore.Dispose()
          semaphore = Nothing
        End If
      End If
    End Try

  End Function

  ''' <summary>
  ''' Returns True only after child records are deleted, the transfer is reversed through the
  ''' Pelriro engine, the batch delete (for external calls) succeeds and the DeleteEnd hook passes.
  ''' Every failure path returns False.
  ''' </summary>
  Public Function Delete(ByVal useTransaction As Boolean, ByVal istDialogErfassung As Boolean) As Boolean

    If _mandant Is Nothing Then
      Errors.AppendError(5048, My.Resources.ErrorMissingMandantFormat(System.Reflection.MethodBase.GetCurrentMethod.Name))
      Throw New RueckmeldungOfficeLineException(5001, System.Reflection.MethodBase.GetCurrentMethod.Name)
    End If

    If IstExternerAufruf Then
      Errors.Clear()
    End If

    _istDialogErfassung = istDialogErfassung

    ' A record still marked Neuanlage, handled outside the dialog, is switched to Loeschen.
    If Not IstDialogErfassung And StatusBatch = StatusBatchEnum.Neuanlage Then
      StatusBatch = StatusBatchEnum.Loeschen
    End If


    Try


      ' Early returns here still pass through Finally, which resets Use2ndConnection and clears
      ' Globals.LagerPositionCollection.
      If RueckmeldungsHandle = 0 Then
        Return False 'nicht gefundene Rückmeldungen zurückgeben um TZB zu löschen
      End If

      'FAKopf ermitteln
      If _mandant.MainDevice.Lookup.GetBoolean("IstBeendet", "ELBELORPpsFaBelege", "Mandant = " & CInt(_mandant.Id) & " AND BelID = " & CStr(BelegHandle), False) Then
        ' Unlike Save, a finished document does not throw: Delete records 5037 and returns False
        ' without running any hook or the SaveBatch fallback.
        Errors.AppendError(5037, My.Resources.ErrorFaEndedFormat(BelegHandle))
        Return False

      End If

      'GARRITIX FREMF Loeschen vor automatisch am Feld
      If _bag Is Nothing Then _bag = New ParameterBag
      _bag.ObjectValues("Rueckmeldung") = Me
      _bag.ShortValues("CancelDelete") = 0
      If Not _mandant.ExecuteGARRITIX(GarritixListId.FKMeld_DeleteStart, New GarritixContextParameterBag(_bag)) Then
        Errors.AppendError(6932, My.Resources.ErrorGARRITIX)
        Throw New ExecuteGarritixOfficeLineException(System.Enum.GetName(GetType(GarritixListId), GarritixListId.FKMeld_DeleteStart))
      End If
      If _bag.ExistParameter("CancelDelete") AndAlso CBool(_bag.ShortValues("CancelDelete")) Then
        Errors.AppendError(6932, My.Resources.ErrorGARRITIX)
        Throw New ExecuteGarritixOfficeLineException(System.Enum.GetName(GetType(GarritixListId), GarritixListId.FKMeld_DeleteStart))
      End If

      If IstExternerAufruf Then
        'allgemeiner Lagerbuchungs Batchlauf wird GENAU 1 MAL instanziert,also auch hier bei der Rückmeldungslöschung nicht mehrfach initialisieren
        Globals.RueckmeldungenBatchlauf = New Batchlauf
        Globals.RueckmeldungenBatchlauf.Init(_mandant)

        Globals.LagerbuchungBatchlauf = New Wawi.LagerEngine.LagerbuchungBatchlauf
        Globals.LagerbuchungBatchlauf.Initialize(False, True, True, True)

        Globals.LagerPositionCollection = New Dictionary(Of String, Wawi.LagerEngine.LagerPositionCollection)

      End If

      'Lösche die Child-Rückmeldungen
      If Not DeleteChildRueckmeldungen() Then
        Throw New RueckmeldungOfficeLineException(5010)
      End If

     

      ' Children are deleted and this record is queued before the transaction starts, so both run
      ' outside it.
      Globals.RueckmeldungenBatchlauf.DeletedAdd(Me)

      If useTransaction Then
        _mandant.MainDevice.Use2ndConnection = True
        _mandant.MainDevice.GenericConnection.BeginTransaction()
      End If

      ' The inner catch turns every reversal failure into 5001, including the one thrown after
      ' copying the engine's errors. The outer catch therefore sees only that exception type and
      ' keeps the copied errors instead of adding the exception.
      Try
        Dim pelriroRueckmeldungEngine As New Renlarex.OfficeLine.Pps.Pelriro.Engine(_mandant, Today)
        If Not pelriroRueckmeldungEngine.StornoFibuUebergabe(MandantenJahr, RueckmeldungsHandle) Then
          Errors.Add(pelriroRueckmeldungEngine.Errors)
          Throw New RueckmeldungOfficeLineException(5001) 'PelriroUebernehmeRueckListe-Fehler
        End If
      Catch ex As Exception
        Throw New RueckmeldungOfficeLineException(5001)
      End Try


      If IstExternerAufruf Then
        ' MitFAKopfUpdate is forced on for the batch delete, whatever the caller passed to Save
        ' earlier.
        MitFAKopfUpdate = True
        If Not Globals.RueckmeldungenBatchlauf.Delete() Then
          For Each vItem As ApplicationStateInfoItem In Globals.RueckmeldungenBatchlauf.Errors
            Errors.Add(New ApplicationStateInfoItem(vItem.Number, vItem.Description, System.Reflection.MethodBase.GetCurrentMethod.Name, ApplicationStateSeverity.Failure))
          Next
          Throw New RueckmeldungOfficeLineException(5002)
        End If
      End If

      If useTransaction Then
        _mandant.MainDevice.GenericConnection.CommitTransaction()
      End If

      ' Only a failed DeleteEnd call raises an error; unlike DeleteStart, no CancelDelete value is
      ' read back here.
      If _bag Is Nothing Then _bag = New ParameterBag
      _bag.ObjectValues("Rueckmeldung") = Me
      If Not _mandant.ExecuteGARRITIX(GarritixListId.FKMeld_DeleteEnd, New GarritixContextParameterBag(_bag)) Then
        Errors.AppendError(6932, My.Resources.ErrorGARRITIX)
        Throw New ExecuteGarritixOfficeLineException(System.Enum.GetName(GetType(GarritixListId), GarritixListId.FKMeld_DeleteEnd))
      End If

      Return True


    Catch ex As Exception

      If useTransaction Then _mandant.MainDevice.GenericConnection.RollbackTransaction()

      If Not TypeOf (ex) Is RueckmeldungOfficeLineException Then
        Errors.AppendError(5000, My.Resources.ErrorRueckmeldungDeleteFormat(Err.Number, ErrorToString))
      ElseIf (Errors.IsEmpty()) Then
        Errors.AppendException(ex)
      End If

      ' SaveBatch's result is ignored here, and Delete still returns False.
      If Not IstDialogErfassung And IstExternerAufruf Then
        SaveBatch()
      End If

    Finally
      ' Unlike Save, Finally resets Use2ndConnection even when no transaction was requested.
      _mandant.MainDevice.Use2ndConnection = False
      Globals.LagerPositionCollection = Nothing
    End Try

  End Function

#End Region

End Class
