' Loads, saves, deletes and executes batch versions of a production feedback (Rueckmeldung) stored
' in ELBELORPpsRueckmeldungen, and reads its Verursacher rows and serial numbers. Load copies one
' database row into the object's properties, then reads more details depending on RueckmeldungTyp.
' SaveBatch and DeleteBatch do their physical writes inside a transaction on the device's second
' connection and call GARRITIX customizing hooks around it. ExecuteBatch uses StatusBatch to route
' to Save or Delete. Every method needs _mandant set, and failures inside the Try blocks are
' recorded in the shared Errors collection instead of being thrown.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Kalender
Imports Renlarex.OfficeLine.Pps.SernrZuordnung
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.Shared.Core
Imports System.Data.Common

Partial Public Class Rueckmeldung

#Region " Functions "

  ''' <summary>
  ''' Reads one feedback batch into this object and returns False after logging any failure inside
  ''' the Try. Argument checks throw to the caller instead. A batchHandle that does not exist falls
  ''' back to the newest batch of the same feedback.
  ''' </summary>
  Public Function Load(ByVal rueckmeldungsHandle As Integer, ByVal batchHandle As Integer) As Boolean

    'Initializations
    Errors.Clear()

    'Test for parameter correctness
    If Me._mandant Is Nothing Then
      ' This check sits before the Try, so the exception reaches the caller rather than being
      ' turned into a False result.
      Errors.AppendError(6932, My.Resources.Resources.ErrorMissingMandantFormat(System.Reflection.MethodBase.GetCurrentMethod.Name))
      Throw (New RueckmeldungOfficeLineException(5001, System.Reflection.MethodBase.GetCurrentMethod.Name))
    End If
    ' Only zero is rejected here. Any other handle that matches no row is handled further down by
    ' the 5022 exception.
    If rueckmeldungsHandle = 0 Then
      Errors.AppendError(6932, My.Resources.Resources.ErrorRuckmeldungId0Ungueltig)
      Throw (New RueckmeldungOfficeLineException(5001, My.Resources.Resources.ErrorRuckmeldungId0Ungueltig & " (Rueckmeldung.Load())"))
    End If

    Try
      Dim hstatement As String

      ' An existence probe picks the query. If the exact batch exists it is read; otherwise every
      ' batch of the feedback is ordered by BatchID descending.
      If CType(Me._mandant.MainDevice, GenericDevice).GenericConnection.Lookup.RowExists( _
                     "RueckmeldungId", "ELBELORPpsRueckmeldungen", _
                     "Mandant = " & Me._mandant.Id.ToString & " AND RueckmeldungID = " & rueckmeldungsHandle.ToString & " AND BatchID = " & batchHandle.ToString) Then
        hstatement = "SELECT * FROM ELBELORPpsRueckmeldungen WITH(Readuncommitted) " & _
                     "WHERE Mandant = " & Me._mandant.Id.ToString & " AND RueckmeldungID = " & rueckmeldungsHandle.ToString & _
                     " AND BatchID = " & batchHandle.ToString
      Else
        ' With SingleRow only the first row is read, so this loads the highest BatchID. Example:
        ' batches 3, 5 and 7 with batchHandle 9 loads batch 7.
        hstatement = "SELECT * FROM ELBELORPpsRueckmeldungen WITH(Readuncommitted) " & _
                     "WHERE Mandant = " & Me._mandant.Id.ToString & " AND RueckmeldungID = " & rueckmeldungsHandle.ToString & " ORDER BY BatchID DESC"
      End If
      Using reader As IGenericReader = (CType(Me._mandant.MainDevice, GenericDevice)).GenericConnection.ExecuteReader( _
              hstatement, GenericReaderBehaviour.SingleRow)
        With reader
          If .Read Then
            ' RueckmeldungsHandle and BatchHandle are overwritten from the row, so after the
            ' fallback query BatchHandle holds the batch actually loaded, not the one requested.
            Me.RueckmeldungsHandle = reader.GetInt32("RueckmeldungID")
            Me.BatchHandle = reader.GetInt32("BatchID")
            'RueckmeldungsTyp					 Typ																				 smallint
            Me.RueckmeldungTyp = reader.GetInt16("Typ")

            Me.BelegHandle = reader.GetInt32("BelId")
            Me.BelegPositionsHandle = reader.GetInt32("BelPosId")
            Me.Arbeitsplatznummer = reader.GetString("Arbeitsplatznummer")

            Me.Mitarbeiternummer = reader.GetString("Mitarbeiternummer")
            Me.Artikelnummer = reader.GetString("Artikelnummer")
            Me.Werkzeugnummer = reader.GetString("Werkzeugnummer")
            Me.IstEinmalpreis = reader.GetDBBoolean("IstEinmalpreis")
            Me.IstRuesten = reader.GetDBBoolean("IstRuesten")
            Me.DatumZeitStart = reader.GetDateTime("DatumZeitStart")
            Me.DatumZeitEnde = reader.GetDateTime("datumzeitende")
            Me.Menge = reader.GetDecimal("Menge")
            Me.MengeGut = reader.GetDecimal("Mengegut")

            'Bug#20289: Rueckmeldung präzisieren
            Me.SchwundMenge = reader.GetDecimal("Schwund")

            'Menge = Ausschuss
            'Schwund = Ausschuss+Schwund
            ' -> in Menge kommt Ausschuss (=Menge-Schwund)
            If Me.SchwundMenge <> Decimal.Zero Then
              ' The stored Menge includes the Schwund part, so it is reduced to get the Ausschuss.
              ' Example: Menge 10 and Schwund 3 leave Menge 7. A Schwund of zero leaves Menge
              ' unchanged.
              Me.Menge -= Me.SchwundMenge
            End If

            Me.AuspraegungsHandle = reader.GetInt32("AuspraegungId")
            Me.Zusatztext = reader.GetString("Text")
            Me.IstEnde = reader.GetDBBoolean("IstEnde")
            'Bug#19065: Bestimmung des zugeordneten Lagerplatzes (für FA) mit Introduction von Trigger.
            'Bug 17902: LagerplatzID und LagerjobID übernehmen.
            Me.LagerplatzHandle = reader.GetInt32("PlatzID")
            Me.LagerJobHandle = reader.GetInt32("LagerJobId")
            ' An existing LagerJob is reused and only gets a new JobHandle. A new one is built
            ' from DatumZeitStart and MandantenJahr, so both must be valid at this point.
            If Me.LagerJob Is Nothing Then
              Me.LagerJob = New LagerJob(Me._mandant, Me.DatumZeitStart, Me.MandantenJahr, False)
            End If
            Me.LagerJob.JobHandle = Me.LagerJobHandle

            Me.LagerbuchungsHandle = reader.GetInt32("LagerbuchId")
            Me.RueckmeldungsHandleVerursacher = reader.GetInt32("RueckmeldungIDVerursacher")
            Me.Status = reader.GetInt16("Status")
            Me.Meldung = reader.GetString("Meldung")

            Me.LieferantKonto = reader.GetString("Lieferant")

            Me.ArbeitsplatzKostenRuestenIst = reader.GetDecimal("IstApkostenRuesten")
            Me.ArbeitsplatzKostenBetriebIst = reader.GetDecimal("IstApkostenBetrieb")
            Me.LohnKostenRuestenIst = reader.GetDecimal("IstLokostenRuesten")
            Me.LohnKostenBetriebIst = reader.GetDecimal("IstLokostenBetrieb")

            Me.ArbeitsplatzKostenRuestenGesamtIst = reader.GetDecimal("IstApkostenRuestenGes")
            Me.ArbeitsplatzKostenBetriebGesamtIst = reader.GetDecimal("IstApkostenBetriebGes")
            Me.LohnKostenRuestenGesamtIst = reader.GetDecimal("IstLokostenRuestenGes")
            Me.LohnKostenBetriebGesamtIst = reader.GetDecimal("IstLokostenBetriebGes")

            Me.EinzelpreisIst = reader.GetDecimal("IstEinzelpreis")
            Me.GesamtpreisIst = reader.GetDecimal("IstGesamtpreis")
            Me.IstEinzelpreisManuell = reader.GetDBBoolean("EinzelpreisManuell")

            Me.Wkz = reader.GetString("WKz")
            Me.Stillstandnummer = reader.GetString("Stillstandnummer")

            Me.Zusatzkosten = reader.GetDecimal("Zusatzkosten")
            Me.Pause = reader.GetDecimal("Pause")
            Me.MitPausenabzug = reader.GetDBBoolean("IstPausenabzug")
            Me.Projektnummer = reader.GetString("Projekt")
            Me.ArbeitsplatzanteilFaktor = reader.GetDecimal("Arbeitsplatzanteil")
            Me.LohnanteilFaktor = reader.GetDecimal("Lohnanteil")
            Me.IstManuellGebucht = reader.GetDBBoolean("IstManuell")
            Me.Referenz = reader.GetString("Referenz")
            ' Zeitstempel und User
            Me.DatumErstellt = reader.GetDateTime("DatumErstellt")
            Me.DatumGeaendert = reader.GetDateTime("Datumgeaendert")
            Me.UserErstellt = reader.GetString("Usererstellt")
            Me.UserGeaendert = reader.GetString("Usergeaendert")
            Me.StatusBatch = CType(.GetInt16("StatusBatch"), StatusBatchEnum)
            Me.CreateRueckmeldungenSubAuto = .GetDBBoolean("UnterRmAuto")
            Me.IstVerursacherManuell = .GetDBBoolean("IstVerursacherManuell")
            'Details
            'RM-Typ = Split(6)

            If Me.RueckmeldungTyp = 6 Then
              ' A Split that is already attached is kept as it is and is not read again. Only a
              ' new Split gets the keys and the stored split data.
              If Me.Split Is Nothing Then
                Me.Split = New Split(Me._mandant)
                Me.Split.RueckmeldungsHandle = Me.RueckmeldungsHandle
                Me.Split.BatchHandle = Me.BatchHandle
                Me.Split.Artikelnummer = Me.Artikelnummer
                Me.Split.AuspraegungsHandle = Me.AuspraegungsHandle
                Me.Split.SplitDatenRead()
              End If
              ' Verursacher rows are read only for type 6, using the RueckmeldungsHandle and
              ' BatchHandle loaded above.
              Me.VerursacherRead()
            End If
            ' Article details and storage assignments are read only for types 1, 2, 6 and 7. Type
            ' 1 skips the article details but still reads the storage assignments.
            If Me.RueckmeldungTyp = 2 Or Me.RueckmeldungTyp = 6 Or Me.RueckmeldungTyp = 7 Or Me.RueckmeldungTyp = 1 Then
              If Me.RueckmeldungTyp <> 1 Then
                If Me.ArtikelDetailsReadIn() = False Then
                  Throw (New RueckmeldungOfficeLineException(5020))
                End If
              End If
              ' The storage assignments are read when there is no Split or the Split has no
              ' positions. A Split that has positions takes the place of this read.
              If Not Me.Split Is Nothing Then
                If Me.Split.Positionen.Count = 0 Then
                  'Zuordnungen der Lagerplätze bei nicht zu FA übernehmen
                  If Me.LagerplatzzuordnungReadIn = False Then
                    Throw (New RueckmeldungOfficeLineException(5021))
                  End If
                End If
              Else
                'Zuordnungen der Lagerplätze bei nicht zu FA übernehmen
                If Me.LagerplatzzuordnungReadIn = False Then
                  Throw (New RueckmeldungOfficeLineException(5021))
                End If
              End If
            End If

          Else
            ' Sie wollen eine nicht vorhandene Rückmeldung öffnen!
            Throw (New RueckmeldungOfficeLineException(5022))
          End If
        End With
      End Using

    Catch ex As Exception
      ' Every exception in the Try, including the 5020, 5021 and 5022 thrown above, is logged and
      ' turned into False. This leaves the object partly filled.
      Errors.AppendException(ex)
      Return False
    End Try

    Return True

  End Function
  ''' <summary>
  ''' Saves this feedback batch and returns True only if both GARRITIX hooks and the transactional
  ''' write succeed. Errors is not cleared first, so earlier entries remain.
  ''' </summary>
  Public Function SaveBatch() As Boolean


    ' Set only while the transaction is open, so the Catch rolls back just when BeginTransaction
    ' ran and the commit did not complete.
    Dim operationInProgress As Boolean

    ' This check sits outside the Try/Finally because the Finally dereferences _mandant.
    If Me._mandant Is Nothing Then
      Errors.AppendError(5038, My.Resources.Resources.ErrorMissingMandantFormat(System.Reflection.MethodBase.GetCurrentMethod.Name))
      Throw (New RueckmeldungOfficeLineException(5001, System.Reflection.MethodBase.GetCurrentMethod.Name))
    End If
    Try
      Try

        ' New feedbacks and new batches get their numbers from separate TAN sequences. Handles
        ' already set are kept, which turns the save into an update of that record.
        If Me.RueckmeldungsHandle = 0 Then
          ' Geben Sie der neuen Rückmeldung eine Tan
          Me.RueckmeldungsHandle = Me._mandant.MainDevice.GetTan("ELBELORPpsRueckmeldungen", Me._mandant.Id)
        End If
        If Me.BatchHandle = 0 Then
          ' Geben Sie dem neuen Batch eine Fortlaufende Nummer
          Me.BatchHandle = Me._mandant.MainDevice.GetTan("ELBELORPpsRueckmeldungenBatchID", Me._mandant.Id)
        End If

        ' Projektnummer is always taken again from the production order in BelegHandle, replacing
        ' any value loaded or set before.
        Me.Projektnummer = Tools.ProjektnummerGetFromFA(Me.BelegHandle, Me._mandant)

        If Me._bag Is Nothing Then
          Me._bag = New ParameterBag()
        End If
        ' The pre-save hook gets this object and a CancelSave flag reset to 0. A hook that sets
        ' CancelSave to any non-zero value stops the save before anything is written.
        Me._bag.ObjectValues("Rueckmeldung") = Me

        Me._bag.ShortValues("CancelSave") = 0
        If Not Me._mandant.ExecuteGARRITIX(GarritixListId.RueckmeldungSaveBatch, New GarritixContextParameterBag(Me._bag)) Then
          Errors.AppendError(6932, My.Resources.Resources.ErrorGARRITIX)
          Throw (New ExecuteGarritixOfficeLineException([Enum].GetName(GetType(GarritixListId), GarritixListId.RueckmeldungSaveBatch)))
        Else
          If Me._bag.ExistParameter("CancelSave") Then

            If Me._bag.ShortValues("CancelSave") <> 0 Then
              Errors.AppendError(6932, My.Resources.Resources.ErrorGARRITIX)
              Throw (New ExecuteGarritixOfficeLineException([Enum].GetName(GetType(GarritixListId), GarritixListId.RueckmeldungSaveBatch)))
            End If
          End If
        End If

        'Datenschreiben in Transaction 					               #14122# 
        CType(Me._mandant.MainDevice, GenericDevice).Use2ndConnection = True
        ' The transaction runs on the device's second connection. Use2ndConnection is reset in the
        ' Finally whatever the outcome.
        CType(Me._mandant.MainDevice, GenericDevice).GenericConnection.BeginTransaction()
        operationInProgress = True
        Me.SaveRueckmeldungPhysically()
        CType(Me._mandant.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
        operationInProgress = False


        ' This hook runs after the commit, so if it fails the data is already saved and the method
        ' still reports False.
        If Me._bag Is Nothing Then
          Me._bag = New ParameterBag()
        End If
        Me._bag.ObjectValues("Rueckmeldung") = Me
        If Not Me._mandant.ExecuteGARRITIX(GarritixListId.RueckmeldungSaveBatchCommited, New GarritixContextParameterBag(Me._bag)) Then
          Errors.AppendError(6932, My.Resources.Resources.ErrorGARRITIX)
          Throw (New ExecuteGarritixOfficeLineException([Enum].GetName(GetType(GarritixListId), GarritixListId.RueckmeldungSaveBatchCommited)))
        End If

        Return True

      Catch ex As Exception
        ' Foreign exceptions are recorded as error 5000 with the VB Err details. Own exceptions
        ' are added only when nothing was logged yet, so errors written before the throw are not
        ' recorded twice.
        If Not TypeOf ex Is RueckmeldungOfficeLineException Then
          Errors.AppendError(5000, My.Resources.Resources.ErrorRueckmeldungSaveFormat(Err.Number, ErrorToString()))
        ElseIf Errors.IsEmpty() Then
          Errors.AppendException(ex)
        End If
        ' After this Catch the function ends with no explicit Return, so the Boolean default False
        ' is returned.
        If operationInProgress Then
          CType(Me._mandant.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
        End If
      End Try

    Finally
      CType(Me._mandant.MainDevice, GenericDevice).Use2ndConnection = False
    End Try

  End Function

  ''' <summary>
  ''' Deletes feedback data for rueckmeldungsHandle, updates the production order header and
  ''' position in the same transaction, then runs the post-delete hook. Returns True on success and
  ''' False after logging a failure.
  ''' </summary>
  Public Function DeleteBatch(ByVal rueckmeldungsHandle As Integer, ByVal allBatch As Boolean) As Boolean

    Dim batchHandle_act As Integer

    Dim operationInProgress As Boolean

    If Me._mandant Is Nothing OrElse rueckmeldungsHandle = 0 Then
      Throw (New RueckmeldungOfficeLineException(5001, System.Reflection.MethodBase.GetCurrentMethod.Name))
    End If
    Try
      Try

        If allBatch Then
          batchHandle_act = 0
        End If
        ' Only RueckmeldungsHandle is taken from the argument. BelegPositionsHandle and
        ' RueckmeldungTyp used below come from whatever state this object already holds.
        Me.RueckmeldungsHandle = rueckmeldungsHandle

        'Datenschreiben in Transaction 					               #14122# 
        CType(Me._mandant.MainDevice, GenericDevice).Use2ndConnection = True
        CType(Me._mandant.MainDevice, GenericDevice).GenericConnection.BeginTransaction()
        operationInProgress = True

        ' The delete and both order updates share one transaction, so a failure in either update
        ' also undoes the delete.
        Me.DeleteRueckmeldungPhysically(batchHandle_act, allBatch)
        Me.FaKopfEndeUpdate(True)
        ' With no position handle (0 or less) the position update is skipped.
        If Me.BelegPositionsHandle > 0 AndAlso Me.RueckmeldungTyp <> 5 Then
          '#15349#  Löschvorgang nur ausführen, wenn die RM-Typ nicht 5 (Prüfmerkmale) ist,damit Verschleißteile erhalten bleiben (FaBelBedarfMenge)  
          Me.FaPositionUpdate()
        End If
        CType(Me._mandant.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
        operationInProgress = False

        ' A fresh ParameterBag is created here, unlike SaveBatch, so values left by earlier hooks
        ' are not passed on.
        Me._bag = New ParameterBag()
        Me._bag.ObjectValues("Rueckmeldung") = Me
        If Not Me._mandant.ExecuteGARRITIX(Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.RueckmeldungDeleteBatchCommited, New GarritixContextParameterBag(Me._bag)) Then
          Throw (New ExecuteGarritixOfficeLineException([Enum].GetName(GetType(GarritixListId), GarritixListId.RueckmeldungDeleteBatchCommited)))
        End If


        Return True

      Catch ex As Exception
        ' Here the rollback runs before the error is recorded. A hook failure after the commit
        ' does not trigger it because operationInProgress is already False.
        If operationInProgress Then
          CType(Me._mandant.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
        End If
        If Not TypeOf ex Is RueckmeldungOfficeLineException Then
          Errors.AppendError(5000, My.Resources.Resources.ErrorRueckmeldungDeleteFormat(Err.Number, ErrorToString()))
        ElseIf Errors.IsEmpty() Then
          Errors.AppendException(ex)
        End If

      End Try

    Finally
      CType(Me._mandant.MainDevice, GenericDevice).Use2ndConnection = False
    End Try

  End Function


  ''' <summary>
  ''' Runs the pending batch action stored in StatusBatch. New and changed batches both go through
  ''' Save(True, True, False), deletions go through Delete(True, False), and any other status does
  ''' nothing and returns True.
  ''' </summary>
  Public Function ExecuteBatch() As Boolean
    Try

      ' This check is inside the Try, so a missing mandant or zero handle is logged and turns into
      ' False.
      If Me._mandant Is Nothing OrElse Me.RueckmeldungsHandle = 0 Then
        Throw (New RueckmeldungOfficeLineException(5001, System.Reflection.MethodBase.GetCurrentMethod.Name))
      End If
      Select Case Me.StatusBatch
        Case StatusBatchEnum.Neuanlage
          If Save(True, True, False) = False Then
            Return False
          End If
        Case StatusBatchEnum.Aendern
          If Save(True, True, False) = False Then
            Return False
          End If
        Case StatusBatchEnum.Loeschen
          If Delete(True, False) = False Then
            Return False
          End If
        ' An unknown status is not treated as an error and reaches Return True.
        Case Else
          'unbekannt
      End Select

      Return True

    Catch ex As Exception
      ' Foreign exceptions become error 5004 with the VB error description. The function then
      ' returns the default False.
      If Not TypeOf ex Is RueckmeldungOfficeLineException Then
        Errors.AppendError(5004, Err.Description)
      ElseIf Errors.IsEmpty() Then
        Errors.AppendException(ex)
      End If
    End Try

  End Function

  ''' <summary>
  ''' Rebuilds VerursacherCollection from the cause rows of exactly this feedback and batch. Rows
  ''' for which Verursacher.VerursacherRead returns False are dropped.
  ''' </summary>
  Public Sub VerursacherRead()
    Dim statement As String

    Me.VerursacherCollection.Clear()
    statement = "SELECT * FROM ELBELORPpsFaBelegeBedarfVerursacher WITH(READUNCOMMITTED) WHERE Mandant=" & Me._mandant.Id.ToString & _
                " AND RueckmeldungId=" & Me.RueckmeldungsHandle.ToString & " AND BatchId=" & Me.BatchHandle.ToString

    Using reader As IGenericReader = (CType(Me._mandant.MainDevice, GenericDevice)).GenericConnection.ExecuteReader(statement)

      While reader.Read
        Dim vverursacher As New Verursacher
        If vverursacher.VerursacherRead(Me._mandant, reader) Then
          Me.VerursacherCollection.Add(vverursacher)
        End If
      End While
    End Using
  End Sub
  Public Sub VerursacherFARead()
    Dim statement As String

    ' Works out, per cause of the production order, the base quantity still left for this
    ' feedback. Base rows (RueckmeldungId 0) are loaded first, then the quantities already booked
    ' by other feedbacks or other batches are subtracted.
    Me.VerursacherFACollection.Clear()
    'Basisdaten übertragen
    statement = "SELECT * FROM ELBELORPpsFaBelegeBedarfVerursacher WITH(READUNCOMMITTED) WHERE Mandant=" & Me._mandant.Id.ToString & _
                " AND BelID=" & Me.BelegHandle.ToString & " AND RueckmeldungId=0"
    Dim verursacher As Verursacher
    Using reader As IGenericReader = (CType(Me._mandant.MainDevice, GenericDevice)).GenericConnection.ExecuteReader(statement)
      While reader.Read
        verursacher = New Verursacher
        If verursacher.VerursacherRead(Me._mandant, reader) Then
          Me.VerursacherFACollection.Add(verursacher)
        End If
      End While
    End Using
    ' AND binds tighter than OR, so this matches rows of any other non-zero feedback, plus rows of
    ' this feedback that belong to a different batch. The current batch's own rows are never
    ' subtracted.
    statement = "SELECT * FROM ELBELORPpsFaBelegeBedarfVerursacher WITH(READUNCOMMITTED) WHERE Mandant=" & Me._mandant.Id.ToString & _
                " AND BelID=" & Me.BelegHandle.ToString & " AND (RueckmeldungId<>0 AND " & _
                "RueckmeldungId<>" & Me.RueckmeldungsHandle.ToString & " OR (RueckmeldungId=" & Me.RueckmeldungsHandle.ToString & "   " & _
                "  AND BatchID<>" & Me.BatchHandle.ToString & "))"
    Using reader As IGenericReader = (CType(Me._mandant.MainDevice, GenericDevice)).GenericConnection.ExecuteReader(statement)
      While reader.Read
        Dim vverursacher As Verursacher
        For Each vverursacher In Me.VerursacherFACollection
          ' A row is matched by VerursacherID, VerursacherSubID and Verursachertyp, and only the
          ' first match is reduced. Rows with no base entry change nothing.
          If vverursacher.VerursacherHandle = reader.GetInt32("VerursacherID") AndAlso vverursacher.VerursacherSubHandle = reader.GetInt32("VerursacherSubID") AndAlso vverursacher.VerursacherTyp = reader.GetInt16("Verursachertyp") Then
            vverursacher.MengeBasis -= reader.GetDecimal("MengeBasis")
            Exit For
          End If
        Next vverursacher
      End While
    End Using
    'Verursacher mit "resultierenden" Mengen<0 auf Menge=0 setzen
    For Each verursacher In Me.VerursacherFACollection
      ' Over-booked causes are clamped. Example: base 10 with other bookings of 4 and 8 gives -2,
      ' which is stored as 0.
      If verursacher.MengeBasis < Decimal.Zero Then
        verursacher.MengeBasis = Decimal.Zero
      End If
    Next verursacher
  End Sub
  ''' <summary>
  ''' Collects the serial numbers of this feedback as Ursprung items for the serial number
  ''' assignment. Only types 2 and 6 produce entries; every other type returns an empty collection.
  ''' </summary>
  Public Function SeriennummernForSernrZuordnungGet() As SernrZuordnungSeriennummernCollection
    Dim collection_out As New SernrZuordnungSeriennummernCollection()
    Dim item As SernrZuordnungSeriennummerItem
    If Me.RueckmeldungTyp = 2 OrElse Me.RueckmeldungTyp = 6 Then
      ' Entries from the feedback's own storage places use the feedback's article and Auspraegung.
      If Not Me.Lagerplaetze Is Nothing AndAlso Me.Lagerplaetze.Count > 0 Then
        For Each lagerplatz As LagerPosition In Me.Lagerplaetze
          If lagerplatz.SeriennummernEintraege IsNot Nothing Then
            For Each sernrEintrag As SeriennummernEintrag In lagerplatz.SeriennummernEintraege
              item = New SernrZuordnungSeriennummerItem()
              item.Postype = SernrZuordnungSeriennummerItem.Postypes.Ursprung
              item.Artikelnummer = Me.Artikelnummer
              item.AuspraegungsHandle = Me.AuspraegungsHandle
              item.Datum = Me.DatumZeitStart
              item.RueckmeldungsHandle = Me.RueckmeldungsHandle
              item.RueckmeldungTyp = Me.RueckmeldungTyp

              item.Seriennummer = sernrEintrag.Seriennummer
              item.IstAktuelleRueckmeldung = True
              collection_out.Add(item)
            Next
          End If
        Next
      End If

      ' Entries from split positions take article and Auspraegung from the position but date,
      ' handle and type from the feedback. All items are marked as belonging to the current
      ' feedback.
      If Not Me.Split Is Nothing Then
        For Each pos As SplitPosition In Me.Split.Positionen.Values
          For Each lagerplatz As LagerPosition In pos.Lagerplaetze
            If lagerplatz.SeriennummernEintraege IsNot Nothing Then
              For Each sernrEintrag As SeriennummernEintrag In lagerplatz.SeriennummernEintraege
                item = New SernrZuordnungSeriennummerItem()
                item.Postype = SernrZuordnungSeriennummerItem.Postypes.Ursprung
                item.Artikelnummer = pos.Artikelnummer
                item.AuspraegungsHandle = pos.AuspraegungsHandle
                item.Datum = Me.DatumZeitStart
                item.RueckmeldungsHandle = Me.RueckmeldungsHandle
                item.RueckmeldungTyp = Me.RueckmeldungTyp
                item.Seriennummer = sernrEintrag.Seriennummer
                item.IstAktuelleRueckmeldung = True

                collection_out.Add(item)
              Next
            End If
          Next

        Next
      End If
    End If
    ' A new collection is built on every call, so callers get no shared state between calls.
    Return collection_out
  End Function
#End Region

End Class
