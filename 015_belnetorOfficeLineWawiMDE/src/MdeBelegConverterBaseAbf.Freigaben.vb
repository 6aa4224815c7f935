Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports NLog
Imports Renlarex.OfficeLine.Data
Imports belnetor.Sage100.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports System.Text
Imports belnetor.OfficeLine.Integration.Tools
Imports Renlarex.OfficeLine.Wawi.Tools

Partial Public MustInherit Class MdeBelegConverterBaseAbf
  Inherits MdeBelegConverterBase

#Region "Freigabe Abf-Aufträge"

  ''' <summary>
  ''' Returns True when the release may go ahead, either because nothing was released before or
  ''' because the earlier releases were removed. It returns False after adding an error to
  ''' errorsFreigabe, when the user declines, or when a removal fails. A non-empty posIdList
  ''' switches the check from the whole document to its referenced positions.
  ''' </summary>
  Private Function CheckFreigaben(ByVal belId As Integer, ByVal posIdList As String, ByVal allBelege As Boolean, ByVal errorsFreigabe As ApplicationStateInfo) As Boolean
    Dim result As Boolean
    Dim message As String
    Dim clauseBelArt As String

    ' Collects each referenced position id that already has a release, once each, so the counts
    ' shown in messages do not double up on repeated ids.
    Dim referenzPosListFreigegeben As IList(Of Integer) = New List(Of Integer)

    result = False

    ' When the configuration turns the check off, the method returns before any database access,
    ' so existing releases are neither reported nor removed.
    If BehaviourConfiguration?.KeinePruefungVorhandeneFreigaben = True Then
      result = True
      Return result
    End If

    Try
      ' prüfen, ob es Freigaben zu diesem Beleg/diesen Positionen gibt (z.B. um nach Importfehler mit Fehler abzubrechen)
      If _abfFreigabeMode = AbfFreigabeModes.AbfFreigabeModeVersandVk Then
        ' The Versand-VK mode takes precedence over Erfassungsart, so a purchase-side call in that
        ' mode still uses the Versand-VK clause.
        clauseBelArt = DataAccess.MdeBelegFreigabeDataProvider.GetMdeBelegartenClauseVersandVk(True)
      ElseIf Erfassungsart = Erfassungsart.Einkauf Then
        clauseBelArt = DataAccess.MdeBelegFreigabeDataProvider.GetMdeBelegartenClauseEinkauf(True, True)
      Else
        clauseBelArt = DataAccess.MdeBelegFreigabeDataProvider.GetMdeBelegartenClauseVerkauf(True, True)
      End If

      ' The "EK"/"VK" code selects the purchase or sales side in the release queries, and every
      ' Erfassungsart other than Einkauf counts as sales.
      Dim erfassungsartKz As String
      If Erfassungsart = Erfassungsart.Einkauf Then
        erfassungsartKz = "EK"
      Else
        erfassungsartKz = "VK"
      End If

      ' erst mal bereits vorhandene Freigaben in MdeBelege suchen; BelPos eigentlich unnötig
      If Len(posIdList) > 0 Then
        ' posIdList is turned into a list that Expression.Count and Expression.Parse read with a
        ' 1-based index, so the loop runs from 1 to the count. Entries that parse to 0 or less are
        ' skipped.
        Dim belPosIdList As String = BelegfreigabeHelper.GetBelPosIdList(posIdList, ";")
        If Len(belPosIdList) > 0 Then
          For p As Integer = 1 To Expression.Count(belPosIdList)
            Dim referenzPosId As Integer = CInt(Expression.Parse(belPosIdList, CShort(p)))
            If referenzPosId > 0 Then
              ' The lookup is made per position with document id 0, so only the referenced
              ' position id and the type clause decide whether it counts as already released.
              If DataAccess.MdeBelegFreigabeDataProvider.MdeSollbelegPosExist(Man, erfassungsartKz, 0, referenzPosId, 0, False, False, "", clauseBelArt) Then
                LoggerNLog.Info($"Freigabe Abf (CheckFreigaben): MdeSollbelegPosExist {erfassungsartKz}::{referenzPosId}")
                ' In auto-release mode, the first position that is already released aborts the
                ' check with the generic error, before the remaining positions are examined.
                If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
                  errorsFreigabe.AppendError(5405, My.Resources.errBelegBereitsFreigegeben)
                  result = False
                  Return result
                End If
                If Not referenzPosListFreigegeben.Contains(referenzPosId) Then referenzPosListFreigegeben.Add(referenzPosId)
              End If
            End If
          Next
        End If

        ' Example: if two of the referenced positions are already released and the mode is not
        ' auto release, the count 2 goes into the question or the error text below.
        If referenzPosListFreigegeben.Any Then
          ' This branch cannot be reached from the loop above, which already returns in
          ' auto-release mode. It repeats that guard with the more detailed per-position message.
          If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
            Dim belOrderNo = BelegFunctions.FormatBelegNummer(Man, Erfassungsart, belId)
            message = String.Format(My.Resources.errBelegPosBereitsFreigegeben, referenzPosListFreigegeben.Count, belOrderNo)
            errorsFreigabe.AppendError(5405, message)
            result = False
            Return result

          End If

          ' A Nothing BehaviourConfiguration counts as False, so only an explicit True reaches
          ' the Else branch, which trims positions without asking.
          If Not If(BehaviourConfiguration?.VorhandeneFreigabenAusSollbelegenEntfernenWithoutMessage, False) Then
            ' Fehlermeldung anzeigen
            If Not allBelege Then
              ' A user prompt only happens for a single-document run with messages enabled. With
              ' messages suppressed, the check fails instead of deleting anything silently.
              If SuppressMessages = False Then
                message = String.Format(My.Resources.msgBereitsX0PositionenFreigegebenErneutFreigeben, referenzPosListFreigegeben.Count)
                message = message.Replace("\n", Environment.NewLine)
                ' Only an explicit Yes removes the existing releases. Any other answer stops the
                ' release with False and adds no error.
                If _message.DoMessageBox(7, message) <> MsgBoxResult.Yes Then
                  result = False
                  Return result
                Else
                  ' When the user confirms, the MDE documents behind these positions are deleted
                  ' as a whole. The silent path below only removes the position references
                  ' instead.
                  If BelegFreigabeAbfDeleteByPos(belId, referenzPosListFreigegeben, Erfassungsart) = False Then
                    result = False
                    Return result
                  End If
                End If
              Else
                errorsFreigabe.AppendError(5405, My.Resources.errBelegBereitsFreigegeben)
                result = False
                Return result
              End If
            Else
              ' In a run over all documents, no one is asked, so the existing releases are
              ' reported as an error that names the formatted document number.
              Dim belOrderNo = BelegFunctions.FormatBelegNummer(Man, Erfassungsart, belId)
              message = String.Format(My.Resources.errBelegPosBereitsFreigegeben, referenzPosListFreigegeben.Count, belOrderNo)
              errorsFreigabe.AppendError(5405, message)
              result = False
              Return result
            End If
          Else
            ' Configured silent removal strips only the references to these positions, so MDE
            ' documents that still hold other quantities survive.
            If BelegFreigabeAbfRemovePositionen(belId, referenzPosListFreigegeben, Erfassungsart) = False Then
              result = False
              Return result
            End If
          End If
        End If
      Else
        ' prüfen, ob es Freigaben zu diesem Beleg gibt (z.B. um nach Importfehler erneut zu starten)
        If MdeBasicFunctions.MdeSollbelegExist(Man, belId, erfassungsartKz, False, True, "", clauseBelArt) Then
          LoggerNLog.Info($"Freigabe Abf (CheckFreigaben): MdeSollbelegExist {erfassungsartKz}::{belId}")
          ' The whole-document branch follows the same decision order as the position branch: an
          ' auto-release abort first, then a prompt, an error or a silent delete.
          If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
            errorsFreigabe.AppendError(5405, My.Resources.errBelegBereitsFreigegeben)
            result = False
            Return result
          End If

          If Not If(BehaviourConfiguration?.VorhandeneFreigabenAusSollbelegenEntfernenWithoutMessage, False) Then
            ' Fehlermeldung anzeigen
            If allBelege = False Then
              If SuppressMessages = False Then
                message = My.Resources.msgBelegBereitsFreigegebenErneutFreigeben
                message = message.Replace("\n", Environment.NewLine)
                If _message.DoMessageBox(7, message) <> MsgBoxResult.Yes Then
                  result = False
                  Return result
                Else
                  If BelegFreigabeAbfDelete(belId) = False Then
                    result = False
                    Return result
                  End If
                End If
              Else
                errorsFreigabe.AppendError(5405, My.Resources.errBelegBereitsFreigegeben)
                result = False
                Return result
              End If
            Else
              ' A run over all documents reports the document number instead of asking. Nothing is
              ' deleted in this case.
              Dim belOrderNo = BelegFunctions.FormatBelegNummer(Man, Erfassungsart, belId)
              message = String.Format(My.Resources.errBelegX0BereitsFreigegeben, belOrderNo)
              errorsFreigabe.AppendError(5405, message)
              result = False
              Return result
            End If
          Else
            ' The silent path deletes the whole document's releases without a prompt, and the log
            ' lines bracket the deletion so a failure shows up between them.
            LoggerNLog.Info($"Freigabe Abf (CheckFreigaben): vorhandene Freigabe löschen {erfassungsartKz}::{belId}")
            If BelegFreigabeAbfDelete(belId) = False Then
              result = False
              Return result
            End If
            LoggerNLog.Info($"Freigabe Abf (CheckFreigaben): vorhandene Freigabe gelöscht {erfassungsartKz}::{belId}")
          End If
        End If
      End If
      ' This is reached only when no branch returned early: either nothing was found, or the
      ' existing releases were removed.
      result = True
    Catch ex As Exception
      ' Exceptions from the removal methods, which rethrow, end up here too, so a database error
      ' becomes an entry in errorsFreigabe and a False result.
      LogError(ex, errorsFreigabe)
      result = False
    Finally
      Debug.Print($"'CheckFreigeben' returns '{result}'")
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Deletes the MDE document headers whose release positions refer to the given positions. It
  ''' returns False when the configuration or the user forbids the deletion, and True otherwise,
  ''' including when nothing matches.
  ''' </summary>
  Friend Function BelegFreigabeAbfDeleteByPos(ByVal referenzBelId As Integer, ByVal referenzPosIdList As IList(Of Integer), ByVal erfassungsartDelete As Erfassungsart) As Boolean
    Dim clauseAutoFreigabe = String.Empty
    Dim clauseBelArt As String

    Try
      ' This defaults to "delete nothing" and is only read from the configuration in auto-release
      ' mode, so outside that mode it never blocks a deletion.
      Dim deleteAutoFreigaben As MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE

      ' The Versand-VK mode gets no auto-release filter, so every matching release of the
      ' Versand-VK document types is a deletion candidate.
      If _abfFreigabeMode = AbfFreigabeModes.AbfFreigabeModeVersandVk Then
        clauseAutoFreigabe = ""
        clauseBelArt = DataAccess.MdeBelegFreigabeDataProvider.GetMdeBelegartenClauseVersandVk(True)
      Else

        If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
          If erfassungsartDelete = Erfassungsart.Einkauf Then
            deleteAutoFreigaben = CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200433)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
          Else
            deleteAutoFreigaben = CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200436)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
          End If
          ' Only NUR_AUTOFREIGABE narrows the query. KEINE and ALLE_BELEGE leave the filter on
          ' document type alone, and KEINE is enforced further down by returning False.
          Select Case deleteAutoFreigaben
            Case MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE
              ' alle Belege unverändert lassen: nichts löschen
            Case MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_NUR_AUTOFREIGABE
              ' nur AutoFreigaben löschen
              clauseAutoFreigabe = "(abaMdeBelege.IstAutoFreigabe = -1)"
            Case MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_ALLE_BELEGE
              ' alle löschen
          End Select
        End If

        If erfassungsartDelete = Erfassungsart.Einkauf Then
          clauseBelArt = DataAccess.MdeBelegFreigabeDataProvider.GetMdeBelegartenClauseEinkauf(True, False)
        Else
          clauseBelArt = DataAccess.MdeBelegFreigabeDataProvider.GetMdeBelegartenClauseVerkauf(True, False)
        End If
      End If

      Dim erfassungsartKz As String
      If erfassungsartDelete = Erfassungsart.Einkauf Then
        erfassungsartKz = "EK"
      Else
        erfassungsartKz = "VK"
      End If

      Dim prompt As Boolean = False

      ' The optional WHERE part is combined with AND. Example: NUR_AUTOFREIGABE on the sales side
      ' gives the auto-release clause joined with the sales document-type clause, while every
      ' other setting gives the type clause alone.
      Dim stbOptional As String = ""
      If Not String.IsNullOrEmpty(clauseAutoFreigabe) Then
        stbOptional = SqlStrings.ClauseAnd(stbOptional, clauseAutoFreigabe)
      End If
      If Not String.IsNullOrEmpty(clauseBelArt) Then
        stbOptional = SqlStrings.ClauseAnd(stbOptional, clauseBelArt)
      End If

      ' This existence query only decides whether to warn or ask. The rows to delete come from the
      ' key query further down.
      If DataAccess.MdeBelegFreigabeDataProvider.MdeSollbelegPosExist(Man, erfassungsartKz,
                                                                       referenzBelId, referenzPosIdList, False, True, "", stbOptional) Then
        prompt = True
      End If

      If prompt Then
        ' vorhandene löschen ?
        If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
          ' Existing releases with the setting "delete nothing" make the method fail before the
          ' user is asked anything.
          If deleteAutoFreigaben = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE Then
            Return False
          End If
        End If

        ' When messages are suppressed, existing releases are overwritten without asking.
        If SuppressMessages = False Then
          Dim message = My.Resources.msgBelegBearbeitetBelegfreigabeUndo
          message = message.Replace("\n", Environment.NewLine)
          If _message.DoMessageBox(7, message) <> MsgBoxResult.Yes Then
            Return False
          End If
        Else
          ' Freigabes überschreiben
        End If
      End If

      Dim countDeleted As Integer = 0

      ' MdeBelege mit Freigabepositionen löschen
      Using reader As IGenericReader = DataAccess.MdeBelegFreigabeDataProvider.MdeSollbelegeKeySelectCommand(Man, erfassungsartKz, referenzBelId, referenzPosIdList, False, False, "", stbOptional).ExecuteReader
        ' This auto-release guard repeats on the actual key rows: no rows means success with
        ' nothing to do, and the setting "delete nothing" fails even if the earlier check did not.
        If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
          If reader.HasRows = False Then
            reader.Close()
            Return True
          ElseIf deleteAutoFreigaben = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE Then
            reader.Close()
            Return False
          End If
        End If

        ' Each row holds the composite key MachineID, SessionID and MdeBelID of one MDE document,
        ' and that document's header is deleted through the key.
        Do While reader.Read

          Dim machineId = reader.GetString("MachineID")
          Dim SessionId = reader.GetInt32("SessionID")
          Dim mdeBelID = reader.GetInt64("MdeBelID")
          MdeBelegDataProvider.DeleteMdeBelegkopf(Man, machineId, SessionId, mdeBelID, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0, True)
          countDeleted += 1

        Loop
        reader.Close()
      End Using

      ' The count is only reported to the user. The result stays True even when nothing was
      ' deleted.
      If countDeleted > 0 Then
        If SuppressMessages = False Then
          Dim message = String.Format(My.Resources.msgX0BelegfreigabenGeloescht, countDeleted)
          message = message.Replace("\n", Environment.NewLine)
          _message.DoMessageBox(7, message)
        End If
      End If

      Return True

    Catch ex As Exception
      ' Errors are not handled here. They go to the caller, which CheckFreigaben logs into
      ' errorsFreigabe.
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Removes the references to the given positions from every matching MDE target document. A
  ''' document is saved when article quantity remains and deleted when none does. The method returns
  ''' False only when the configuration or the user forbids the removal.
  ''' </summary>
  Friend Function BelegFreigabeAbfRemovePositionen(ByVal referenzBelId As Integer, ByVal referenzPosIdList As IList(Of Integer), ByVal erfassungsartDelete As Erfassungsart) As Boolean
    Dim clauseAutoFreigabe As String
    Dim clauseBelArt As String

    Try
      Dim deleteAutoFreigaben As MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE
      ' The delete setting is read only in auto-release mode, and every later use of it is guarded
      ' by that same mode check.
      If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
        If erfassungsartDelete = Erfassungsart.Einkauf Then
          deleteAutoFreigaben = CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200433)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
        Else
          deleteAutoFreigaben = CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200436)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
        End If
      End If

      Dim erfassungsartKz As String
      If erfassungsartDelete = Erfassungsart.Einkauf Then
        erfassungsartKz = "EK"
      Else
        erfassungsartKz = "VK"
      End If

      ' BearbeiteteFreigaben behandeln
      ' ob überhaupt bearbeitete Freigaben vorliegen; Auto-Freigaben, die nicht geändert wurden, müssen hier nicht beachtet werden
      If CheckZuLoeschendeBearbeiteteFreigabenVorhanden(erfassungsartDelete, referenzBelId, referenzPosIdList, clauseBelArt, clauseAutoFreigabe) Then
        ' es gibt bearbeitete Freigaben zu löschen
        If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
          ' Edited releases with the setting "delete nothing" make the method fail before the user
          ' is prompted.
          If deleteAutoFreigaben = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE Then
            Return False
          End If
        End If

        ' When silent removal is configured, no prompt is shown and the references are removed
        ' directly.
        If Not If(BehaviourConfiguration?.VorhandeneFreigabenAusSollbelegenEntfernenWithoutMessage, False) Then
          ' Fehlermeldung anzeigen
          If SuppressMessages = False Then
            ' nachfragen
            Dim message = My.Resources.msgBelegBearbeitetBelegfreigabeUndo
            message = message.Replace("\n", Environment.NewLine)
            If _message.DoMessageBox(7, message) <> MsgBoxResult.Yes Then
              Return False
            End If
          Else
            ' Freigabes überschreiben
          End If
        Else

        End If
      End If

      ' Sollbelege updaten
      Dim prompt As Boolean = False

      ' The two clauses used here are the ones CheckZuLoeschendeBearbeiteteFreigabenVorhanden
      ' filled in by reference, so that call must come before this filter is built.
      Dim stbOptional As String = ""

      If Not String.IsNullOrEmpty(clauseAutoFreigabe) Then
        stbOptional = SqlStrings.ClauseAnd(stbOptional, clauseAutoFreigabe)
      End If

      If Not String.IsNullOrEmpty(clauseBelArt) Then
        stbOptional = SqlStrings.ClauseAnd(stbOptional, clauseBelArt)
      End If


      ' The key query runs with a different flag from the existence check, so it can return
      ' documents that the check above did not count as edited.
      Dim reader As IGenericReader = DataAccess.MdeBelegFreigabeDataProvider.MdeSollbelegeKeySelectCommand(Man, erfassungsartKz, referenzBelId, referenzPosIdList, False, False, "", stbOptional).ExecuteReader
      Using (reader)
        ' In auto-release mode, no matching documents is a success, while the setting "delete
        ' nothing" with existing documents is a failure.
        If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
          If reader.HasRows = False Then
            reader.Close()
            Return True
          ElseIf deleteAutoFreigaben = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE Then
            reader.Close()
            Return False
          End If
        End If

        Dim countDeleted As Integer = 0
        Do While reader.Read
          Dim machineId = reader.GetString("MachineID")
          Dim SessionId = reader.GetInt32("SessionID")
          Dim mdeBelID = reader.GetInt64("MdeBelID")
          ' A new MdeBeleg is built for each key row, and the Finally block disposes it whether
          ' the removal succeeds or throws.
          Dim mdeSollbeleg = New MdeBeleg
          Try
          mdeSollbeleg.Initialize(Man, Belegjahr)
          ' A document that fails to load aborts the whole loop with error 25020. Documents
          ' already changed earlier in the loop stay as they are.
          If mdeSollbeleg.Load(machineId, SessionId, mdeBelID, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0) Then
            ' Referenz entfernen
            For Each referenzPosId In referenzPosIdList
              RemoveReferenzFromSollbeleg(mdeSollbeleg, erfassungsartKz, referenzBelId, referenzPosId)
            Next
          Else
            ' Fehler beim Laden des MDEBeleges ist eigentlich ein Fehler oder Warnung?
            Throw New OfficeLineException(25020, $"MDE-Sollbeleg '{mdeBelID}' laden fehlgeschlagen.")
          End If

          ' MDE-Beleg löschen, wenn kein Menge mehr 
          Dim positionen = mdeSollbeleg.MdePositionen

          ' Only article positions count toward the remaining quantity. Example: article positions
          ' with MengeBasis 3 and 0 give 3, so the document is saved. Values 2 and -2 sum to 0, so
          ' the document is deleted.
          Dim summeMenge As Decimal = positionen.Where(Function(p) p.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel).ToList.Sum(Function(p) p.MengeBasis)
          If summeMenge = 0 Then
            ' delete MdeBeleg
            MdeBelegDataProvider.DeleteMdeBelegkopf(Man, machineId, SessionId, mdeBelID, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0, True)
          Else
            ' save MDEBeleg, wenn noch Mengen vorhanden sind
            If Not mdeSollbeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False) Then
              ' Fehler beim Speichern des MDEBeleges ist eigentlich ein Fehler oder Warnung?
              Throw New OfficeLineException(25020, $"MDE-Sollbeleg '{mdeBelID}' speichern fehlgeschlagen.")
            End If
          End If

          Finally
            mdeSollbeleg.Dispose()
          End Try

          ' This counts every processed document, whether it was deleted or saved with its
          ' references removed, and that total feeds the user message.
          countDeleted += 1

        Loop
        reader.Close()
        If countDeleted > 0 Then
          If SuppressMessages = False Then
            Dim message = String.Format(My.Resources.msgX0BelegfreigabenGeloescht, countDeleted)
            message = message.Replace("\n", Environment.NewLine)
            _message.DoMessageBox(7, message)
          End If
        End If
      End Using

      ' The result is True whether or not any document matched.
      Return True

    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Returns True when releases exist for the given document and positions under the current delete
  ''' filter. It also returns the document-type clause and the auto-release clause through
  ''' clauseBelArt and clauseAutoFreigabe for the caller to reuse.
  ''' </summary>
  Private Function CheckZuLoeschendeBearbeiteteFreigabenVorhanden(ByVal erfassungsartDelete As Erfassungsart, ByVal referenzBelId As Integer, ByVal referenzPosIdList As IList(Of Integer), ByRef clauseBelArt As String, ByRef clauseAutoFreigabe As String) As Boolean
    Dim deleteAutoFreigaben As MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE = MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE
    If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
      If erfassungsartDelete = Erfassungsart.Einkauf Then
        deleteAutoFreigaben = CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200433)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
      Else
        deleteAutoFreigaben = CType(ConversionHelper.ToInt32(Man.PropertyManager.GetValue(250200436)), MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE)
      End If
    End If

    ' In Versand-VK mode the auto-release clause is set to empty, so the delete setting read above
    ' has no effect on the filter.
    If _abfFreigabeMode = AbfFreigabeModes.AbfFreigabeModeVersandVk Then
      clauseAutoFreigabe = ""
      clauseBelArt = DataAccess.MdeBelegFreigabeDataProvider.GetMdeBelegartenClauseVersandVk(True)
    Else

      ' The auto-release clause is only assigned for NUR_AUTOFREIGABE. In every other case the
      ' ByRef argument keeps the value it had when the method was called.
      If ModeAutoFreigabe = MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE Then
        Select Case deleteAutoFreigaben
          Case MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_KEINE
            ' alle Belege unverändert lassen: nichts löschen
          Case MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_NUR_AUTOFREIGABE
            ' nur AutoFreigaben löschen
            clauseAutoFreigabe = "(abaMdeBelege.IstAutoFreigabe = -1)"
          Case MdeEnum.MDE_BELEGFREIGABE_DELETE_BELEGE.MDE_BELEGFREIGABE_DELETE_BELEGE_ALLE_BELEGE
            ' alle löschen
        End Select
      End If

      If erfassungsartDelete = Erfassungsart.Einkauf Then
        clauseBelArt = DataAccess.MdeBelegFreigabeDataProvider.GetMdeBelegartenClauseEinkauf(True, False)
      Else
        clauseBelArt = DataAccess.MdeBelegFreigabeDataProvider.GetMdeBelegartenClauseVerkauf(True, False)
      End If
    End If

    Dim erfassungsartKz As String
    If erfassungsartDelete = Erfassungsart.Einkauf Then
      erfassungsartKz = "EK"
    Else
      erfassungsartKz = "VK"
    End If

    Dim stbOptional As String = ""
    If Not String.IsNullOrEmpty(clauseAutoFreigabe) Then
      stbOptional = SqlStrings.ClauseAnd(stbOptional, clauseAutoFreigabe)
    End If

    If Not String.IsNullOrEmpty(clauseBelArt) Then
      stbOptional = SqlStrings.ClauseAnd(stbOptional, clauseBelArt)
    End If

    ' The existence query uses the same flag as the one in BelegFreigabeAbfDeleteByPos, so both
    ' methods count existing releases the same way.
    If DataAccess.MdeBelegFreigabeDataProvider.MdeSollbelegPosExist(Man, erfassungsartKz, referenzBelId, referenzPosIdList, False, True, "", stbOptional) Then
      Return True
    Else
      Return False
    End If
  End Function

#End Region

End Class
