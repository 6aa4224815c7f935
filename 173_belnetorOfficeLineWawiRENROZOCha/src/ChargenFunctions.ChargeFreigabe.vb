' Changes the lock and special-release state of one batch (Charge) of an article and
' characteristic, and optionally carries the change over to the pallets holding that batch. It
' also sets a batch inactive, starts a new batch for a production order and gathers pending label
' print jobs. A lock change first withdraws the batch's special releases when locking. It then
' updates the pallets through PaletteSperrgrundAendern, writes the lock-reason row and batch
' status, and in release mode makes a second pass to align pallet status with the batch. A
' special-release change follows the same order of pallets first, then the batch row, then the
' batch status. Lock reasons and special releases exclude each other, because activation is
' refused while lock reasons exist.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.Core.Tools

Partial Public Class ChargenFunctions


#Region "Chargenfreigabe/sperre"

  ''' <summary>
  ''' Sets (freigabe False) or lifts (freigabe True) one lock reason on a batch, adding the number
  ''' of pallet updates to the caller's ByRef countUpdated. Other routines' errors are collected in
  ''' errors, while failures of its own database calls propagate.
  ''' </summary>
  Private Shared Sub ChargeSperrgrundAendernSub(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal freigabe As Boolean, ByVal sperrgrund As Integer, _
                                                    ByVal sperrgrundBezeichnung As String, ByVal massnahme As String, ByVal kommentar As String, ByVal sendEmail As Boolean, ByVal mitPaletten As Boolean, ByRef countUpdated As Integer, _
                                                    ByVal errors As ApplicationStateInfo)

    Dim benutzer As String = man.Benutzer.Name
    Dim datum As Date = Date.Now
    Dim readerChargen As IGenericReader = Nothing
    Dim readerPaletten As IGenericReader = Nothing
    Dim hasSperrgrund As Boolean
    Dim freigabeStatus As abaEnum.abaFREIGABE_STATUS
    Dim countUpdatedSuper As Integer
    Dim countUpdatedSub As Integer
    Dim readerPallettenSperren As IGenericReader = Nothing

    ' Both keys are checked before any reader is opened, so a missing article or batch throws
    ' without touching the database.
    If Info.IsNullOrEmpty(artikel) Then
      Throw New ArgumentNullException("artikel")
    End If
    If Info.IsNullOrEmpty(charge) Then
      Throw New ArgumentNullException("charge")
    End If
    Try

      'Sonderfreigaben abräumen!
      If Not freigabe Then

        'alle Sonderfreigaben zurücknehmen
        countUpdatedSuper = 0
        ' Each special release stored for the batch is passed back through
        ' ChargeSonderfreigabeAendern, and the release number is taken from the reader column.
        readerChargen = ChargenFreigabeDataProvider.getChargenSonderfreigabenReader(man, artikel, auspraegungId, charge)
        Do While readerChargen.Read()
          ' Reset before every call so that only that call's count is added to the running totals.
          countUpdatedSub = 0
          ChargeSonderfreigabeAendern(man, artikel, auspraegungId, charge, False, readerChargen.GetInt32("Sonderfreigabe"), "", False, False, mitPaletten, False, countUpdatedSub, errors)
          countUpdatedSuper += countUpdatedSub
        Loop
        ' Disposed here so the reader is closed before the pallet readers are opened. The Finally
        ' block repeats the cleanup for exception paths.
        Bfct.DisposeReader(readerChargen)
        countUpdated += countUpdatedSuper

        'alle Sonderfreigaben der Paletten zurücknehmen
        If mitPaletten Then
        End If

      End If


      ' Starts as True and is handed to the batch write commands below; after the first write it
      ' is switched off so the second command gets False.
      Dim sperrenChargen As Boolean

      'Palettensperrung
      If mitPaletten Then
        ' Two independent readers run the same query. The first is consumed by the update loop
        ' below, and the second is read only after the batch status has been written. If opening
        ' the second fails, the first is disposed before the exception is rethrown.
        Try

          ' In release mode only the pallets carrying this lock reason are visited; when locking,
          ' every pallet of the batch is.
          If freigabe Then
            readerPaletten = ChargenFreigabeDataProvider.ChargeGetPalettenMitSperrgrundReader(man, artikel, auspraegungId, charge, sperrgrund)
            readerPallettenSperren = ChargenFreigabeDataProvider.ChargeGetPalettenMitSperrgrundReader(man, artikel, auspraegungId, charge, sperrgrund)
          Else
            readerPaletten = ChargenFreigabeDataProvider.ChargeGetPalettenReader(man, artikel, auspraegungId, charge)
            readerPallettenSperren = ChargenFreigabeDataProvider.ChargeGetPalettenReader(man, artikel, auspraegungId, charge)
          End If
        Catch ex As Exception
          Bfct.DisposeReader(readerPaletten)

          Throw

        End Try
        ' Each pallet is identified by its shipping unit and document year. The per-call count is
        ' added to countUpdated directly, as well as to the running total.
        Do While readerPaletten.Read()
          countUpdatedSub = 0
          PaletteSperrgrundAendern(man, freigabe, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, sendEmail, True, False, errors, readerPaletten.GetValue("Versandeinheit"), readerPaletten.GetInt16("Belegjahr"), "", False, countUpdatedSub)
          countUpdatedSuper += countUpdatedSub
          countUpdated += countUpdatedSub
        Loop
        Bfct.DisposeReader(readerPaletten)

      End If

      'Prüfen ob bereits ein Datensatz zur Charge existiert
      sperrenChargen = True

      ' The row is written when the reason already exists for the batch, or when locking.
      ' Releasing a reason that was never stored therefore writes nothing.
      hasSperrgrund = ChargenFreigabeDataProvider.ChargeSperrgrundExists(man, artikel, auspraegungId, charge, sperrgrund)

      If (hasSperrgrund Or Not freigabe) Then
        ChargenFreigabeDataProvider.ChargenSperrgrundSetzenCommand(man, artikel, auspraegungId, charge, Not freigabe, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, datum, mitPaletten, sperrenChargen).ForEach(Sub(cmd As IGenericCommand) cmd.ExecuteNonQuery())
        'nicht mehr als einmal
        sperrenChargen = False

      End If


      'Chargenstatus
      freigabeStatus = ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, artikel, auspraegungId, charge)

      ' The status read just above reflects the reason row after it was written. In release mode
      ' nothing changes it afterwards, and the pallet pass below copies it.
      If freigabe Then
        'freigeben

      Else
        'sperren
        Dim storedSperrgrund As Integer = 0

        ' The lock command is skipped only when the batch is already SPERRE with this same stored
        ' reason. For example, stored reason 3 and new reason 3 on a locked batch does nothing,
        ' while stored 3 and new 5 runs the command.
        storedSperrgrund = ChargenFreigabeDataProvider.GetChargenSperrgrund(man, artikel, auspraegungId, charge)

        'Wenn der Sperrgrund gleich ist, muss er in Ruhe gelassen werden
        If freigabeStatus <> abaEnum.abaFREIGABE_STATUS.SPERRE Or storedSperrgrund <> sperrgrund Then
          ' sperrenChargen is False here whenever the reason command above already ran, and True
          ' otherwise.
          ChargenFreigabeDataProvider.ChargeSperrenCommand(man, artikel, auspraegungId, charge, sperrgrund, mitPaletten, sperrenChargen).ForEach(Sub(cmd As IGenericCommand) cmd.ExecuteNonQuery())

        End If

      End If


      'Freigabestatus der A-Paletten
      If mitPaletten And freigabe And readerPallettenSperren IsNot Nothing Then
        ' This second pass runs only in release mode. A pallet keeps its state while it still has
        ' any lock reason or any special release. Otherwise it receives the batch's status, but
        ' only when that differs from its current one.
        Do While readerPallettenSperren.Read()
          Dim anySonderfreigaben As Boolean = False
          Dim palettenFreigabestatus As abaEnum.abaFREIGABE_STATUS
          Dim versandeinheit As String = readerPallettenSperren.GetValue("Versandeinheit")
          Dim belegjahr As Int16 = readerPallettenSperren.GetInt16("Belegjahr")

          'prüfen ob Sperrgrund vorhanden. Wenn ja, keine Paletten setzen, da auch Charge vorher nicht aktuallisiert wird
          hasSperrgrund = PalettenFreigabeDataProvider.PaletteCountSperrgruende(man, versandeinheit, belegjahr) > 0

          If hasSperrgrund Then
            'keine Sonderfreigaben, Paletten müssen gesperrt bleiben!
          Else


            'prüfen ob Sonderfreigabe vorhanden, setzten wenn ja und wenn Nein
            anySonderfreigaben = PalettenFreigabeDataProvider.PaletteCountSonderfreigaben(man, versandeinheit, belegjahr) > 0
            If anySonderfreigaben Then
              'keine Palettenfreigaben, solange ein Sonderfreigabe vorhanden ist
            Else

              palettenFreigabestatus = PalettenFreigabeDataProvider.GetPalettenFreigabeStatus(man, versandeinheit, belegjahr)

              'wenn schon gesperret and sperrgrund nicht gesetzt, keine Aktion ausführen. der Sperrgrund der Paletten, wird vom Anwender bestimmt!
              If palettenFreigabestatus <> freigabeStatus Then
                ' The released lock reason and the shared timestamp datum are passed along with
                ' the batch status being copied.
                PalettenFreigabeDataProvider.PaletteFreigabestatusSetzenCommand(man, versandeinheit, belegjahr, sperrgrund, datum, freigabeStatus).ForEach(Sub(cmd As IGenericCommand) cmd.ExecuteNonQuery())
              End If
            End If
          End If
        Loop
        Bfct.DisposeReader(readerPallettenSperren)
      End If

    Catch
      ' Rethrown unchanged; the Finally block below still closes all three readers on every exit
      ' path.
      Throw

    Finally
      Bfct.DisposeReader(readerPallettenSperren)
      Bfct.DisposeReader(readerPaletten)
      Bfct.DisposeReader(readerChargen)
    End Try

  End Sub

  ''' <summary>
  ''' Activates or deactivates one special release on a batch, optionally for its pallets too, and
  ''' adds the pallet update count to countUpdated.
  ''' </summary>
  Private Shared Sub ChargeSonderfreigabeAendernSub(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal aktiv As Boolean, _
                                       ByVal sonderfreigabe As Integer, ByVal sonderfreigabeBezeichnung As String, ByVal mitPaletten As Boolean, ByRef countUpdated As Integer, _
                                     ByVal errors As ApplicationStateInfo)

    Dim benutzer As String = man.Benutzer.Name
    Dim datum As Date = Date.Now
    Dim reader As IGenericReader = Nothing
    Dim readerPaletten As IGenericReader = Nothing
    Dim hasSonderfreigabe As Boolean
    Dim freigabeStatus As abaEnum.abaFREIGABE_STATUS
    Dim countUpdatedSuper As Integer
    Dim countUpdatedSub As Integer
    Dim setCreateChargen As Boolean

    If Info.IsNullOrEmpty(artikel) Then
      Throw New ArgumentNullException("artikel")
    End If
    If Info.IsNullOrEmpty(charge) Then
      Throw New ArgumentNullException("charge")
    End If
    Try
      'Wenn Chargensonderfreigabe gesetzt werden soll
      'prüfen ob noch Sperrgründe vorhanden sind
      'dann darf keine Sonderfreigabe gesetzt werden
      If aktiv Then
        ' Activation is refused while any lock reason is counted for the batch. Error 5106 is
        ' appended and the routine returns without throwing, leaving countUpdated unchanged.
        If ChargenFreigabeDataProvider.ChargeCountSperrgruende(man, artikel, auspraegungId, charge) > 0 Then
          errors.AppendError(5106, My.Resources.NLS_Err_ChargenSonderfreigabeAktiveSperrgruende)
          Exit Sub
        End If


        If mitPaletten Then

        End If
      End If

      If mitPaletten Then
        Try
          ' Activating visits every pallet of the batch; deactivating visits only pallets that
          ' carry this special release.
          If aktiv Then
            readerPaletten = ChargenFreigabeDataProvider.ChargeGetPalettenReader(man, artikel, auspraegungId, charge)

          Else
            readerPaletten = ChargenFreigabeDataProvider.ChargeGetPalettenMitSonderfreigabeReader(man, artikel, auspraegungId, charge, sonderfreigabe)

          End If
        Catch ex As Exception
          Bfct.DisposeReader(readerPaletten)

          Throw

        End Try

        ' Each pallet goes through PaletteSonderfreigabeAendern with its shipping unit and
        ' document year. The per-call count is reset first so only that call's updates are added.
        Do While readerPaletten.Read()
          countUpdatedSub = 0

          PaletteSonderfreigabeAendern(man, aktiv, sonderfreigabe, sonderfreigabeBezeichnung, True, False, errors, readerPaletten.GetValue("Versandeinheit"), readerPaletten.GetInt16("Belegjahr"), "", False, countUpdatedSub)
          countUpdatedSuper += countUpdatedSub
          countUpdated += countUpdatedSub
        Loop
        Bfct.DisposeReader(readerPaletten)

      End If

      'Datensatz für die Sonderfreigabe enthalten (Insert)
      setCreateChargen = True

      'Prüfen ob bereits ein Datensatz zur Charge existiert
      hasSonderfreigabe = ChargenFreigabeDataProvider.ChargeSonderfreigabeExists(man, artikel, auspraegungId, charge, sonderfreigabe)

      ' The special-release row is written when it already exists or when activating. Deactivating
      ' a release that was never stored writes nothing.
      If (hasSonderfreigabe Or aktiv) Then
        ChargenFreigabeDataProvider.ChargenSonderfreigabeSetzenCommand(man, artikel, auspraegungId, charge, aktiv, sonderfreigabe, sonderfreigabeBezeichnung, datum, mitPaletten, setCreateChargen).ForEach(Sub(cmd As IGenericCommand) cmd.ExecuteNonQuery())

        ' Cleared after the row command so ChargeFreigebenCommand below receives False whenever
        ' that command ran.
        setCreateChargen = False
      End If

      'Freigabestatus
      hasSonderfreigabe = ChargenFreigabeDataProvider.ChargeCountSonderfreigaben(man, artikel, auspraegungId, charge) > 0
      ' Status and the count of remaining special releases are read after the row was written, so
      ' they include this change.
      freigabeStatus = ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, artikel, auspraegungId, charge)


      'freigeben
      If aktiv Then
        ' Activation releases the batch only if it is not already FREIGEGEBEN or WA_FREIGEGEBEN.
        If Not {abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN, abaEnum.abaFREIGABE_STATUS.WA_FREIGEGEBEN}.Contains(freigabeStatus) Then
          ChargenFreigabeDataProvider.ChargeFreigebenCommand(man, artikel, auspraegungId, charge, datum, mitPaletten, setCreateChargen).ForEach(Sub(cmd As IGenericCommand) cmd.ExecuteNonQuery())
        End If

      Else
        'sperren
        If Not hasSonderfreigabe And freigabeStatus <> abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN Then
          ' On deactivation the batch status is reset only when no special release is left and the
          ' batch is not FREIGEGEBEN. Removing one of two releases leaves the status alone;
          ' removing the last one resets it.
          ChargenFreigabeSql.ChargeAbaFreigabestatusSetzenCommand(man, artikel, auspraegungId, charge, mitPaletten).ExecuteNonQuery()
        End If

      End If

    Catch
      Throw

    Finally
      Bfct.DisposeReader(readerPaletten)
      Bfct.DisposeReader(reader)

    End Try

  End Sub

  ''' <summary>
  ''' Marks a batch inactive after a permission check. Returns True on success and False when
  ''' permission is missing or when active in-stock pallets still hold the batch; in the pallet case
  ''' error 5102 is also appended. countUpdated receives the number of pallets set inactive, which
  ''' is 0 without mitPaletten.
  ''' </summary>
  Public Shared Function ChargeInaktivSetzen(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByRef errors As ApplicationStateInfo, Optional ByVal mitPaletten As Boolean = False, Optional ByRef countUpdated As Integer = 0) As Boolean

    Dim tATrans As Boolean
    Dim recordset As IGenericRecordset = Nothing
    Dim sbSql As String
    Dim oldGuid As String
    Dim updateCount As Integer
    Dim hasNextVersandeinheit As Boolean
    Dim versandeinheiten As String = String.Empty

    Try
      If Info.IsNullOrEmpty(artikel) Then
        Throw New ArgumentNullException("Artikelnummer")
      End If
      If Info.IsNullOrEmpty(charge) Then
        Throw New ArgumentNullException("Charge")
      End If
      ' A missing state object is created so that the permission and pallet errors below have
      ' somewhere to go, and the caller receives it through ByRef.
      If errors Is Nothing Then
        errors = New ApplicationStateInfo
      End If

      If Not HatBerechtigungChargenFunktion(man, abaEnum.ChargenFunctionsSecurityPermissionsEnum.ChargenFunctionsSecurityPermissionChargeInaktivSetzen, abaEnum.ChargenFunctionsSecurityOptionsEnum.ChargenFunctionsSecurityOptionChargeInaktivSetzen, errors) Then
        ChargeInaktivSetzen = False
        Exit Function
      End If

      ' The joins give one row per pallet position and batch line, so a pallet can appear several
      ' times.
      If mitPaletten Then
        'Ermittlung welche Paletten nicht mehr aktuell sind
        sbSql = "SELECT tP.Versandeinheit"
        sbSql = sbSql & ", tP.Belegjahr"
        sbSql = sbSql & ", tP.GUID"
        sbSql = sbSql & " FROM abaPaletten tP"
        sbSql = sbSql & " INNER JOIN abaPalettenPos tPP"
        sbSql = sbSql & " ON (tPP.Mandant = tP.Mandant)"
        sbSql = sbSql & "  AND (tPP.Versandeinheit = tP.Versandeinheit)"
        sbSql = sbSql & "  AND (tPP.Belegjahr = tP.Belegjahr)"
        sbSql = sbSql & " INNER JOIN abaPalettenPosChargen tPPCh"
        sbSql = sbSql & " ON (tPPCh.Mandant = tPP.Mandant)"
        sbSql = sbSql & "  AND (tPPCh.Versandeinheit = tPP.Versandeinheit)"
        sbSql = sbSql & "  AND (tPPCh.Belegjahr = tPP.Belegjahr)"
        sbSql = sbSql & "  AND (tPPCh.StID = tPP.StID)"
        sbSql = sbSql & " WHERE (tP.Mandant = " & man.Id & ")"
        sbSql = sbSql & " AND (tPP.Artikelnummer = " & SqlStrings.ToSqlString(artikel) & ")"
        sbSql = sbSql & " AND (tPP.AuspraegungID = " & auspraegungId & ")"
        sbSql = sbSql & " AND (tPPCh.Charge = " & SqlStrings.ToSqlString(charge) & ")"
        ' The flags use -1 for True, so this matches active pallets that are still in stock.
        sbSql = sbSql & " AND (tP.Aktiv = -1)"
        sbSql = sbSql & " AND (tP.IstInBestand = -1)"
        sbSql = sbSql & " ORDER BY (tP.GUID)"

        updateCount = 0
        oldGuid = Nothing
        Using reader As IGenericReader = CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(sbSql.ToString)
          Do While reader.Read()
            hasNextVersandeinheit = True

            ' Rows are ordered by GUID, so repeated rows of one pallet are adjacent. Comparing
            ' with the previous GUID counts each pallet once and lists its unit once. For example,
            ' GUIDs A, A, B give a count of 2 and a list of two units.
            If ConversionHelper.ToString(reader.GetValue("GUID")) <> oldGuid Then
              updateCount += 1

              If Info.IsNullOrEmpty(versandeinheiten) Then
                versandeinheiten = ConversionHelper.ToString(reader.GetValue("Versandeinheit"))
              Else
                versandeinheiten &= ", " & ConversionHelper.ToString(reader.GetValue("Versandeinheit"))
              End If
            End If
            oldGuid = ConversionHelper.ToString(reader.GetValue("GUID"))
          Loop
        End Using
        sbSql = String.Empty
      End If

      ' Only set when the pallet check found rows. The routine then stops with error 5102 before
      ' any transaction starts, and the function returns its default False.
      If hasNextVersandeinheit Then
        errors.AppendError(5102, Global.belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1102)).ReplaceParameters(charge, versandeinheiten))
        Exit Function
      End If

      'Datenbank-Transaktion starten
      CType(man.MainDevice, GenericDevice).GenericConnection.BeginTransaction()
      tATrans = True

      ' This query drops the in-stock filter, but by this point no active in-stock pallet of the
      ' batch can remain. It therefore finds active pallets that are out of stock.
      If mitPaletten Then
        'Die Aktualisierung hat nur Einfluss auf die Bezugs-/Vorgänger-Beziehungen auf Paletten-Ebene
        sbSql = "SELECT tP.Versandeinheit"
        sbSql = sbSql & ", tP.Belegjahr"
        sbSql = sbSql & ", tP.GUID"
        sbSql = sbSql & ", tP.Aktiv"
        sbSql = sbSql & " FROM abaPaletten tP"
        sbSql = sbSql & " INNER JOIN abaPalettenPos tPP"
        sbSql = sbSql & " ON (tPP.Mandant = tP.Mandant)"
        sbSql = sbSql & "  AND (tPP.Versandeinheit = tP.Versandeinheit)"
        sbSql = sbSql & "  AND (tPP.Belegjahr = tP.Belegjahr)"
        sbSql = sbSql & " INNER JOIN abaPalettenPosChargen tPPCh"
        sbSql = sbSql & " ON (tPPCh.Mandant = tPP.Mandant)"
        sbSql = sbSql & "  AND (tPPCh.Versandeinheit = tPP.Versandeinheit)"
        sbSql = sbSql & "  AND (tPPCh.Belegjahr = tPP.Belegjahr)"
        sbSql = sbSql & "  AND (tPPCh.StID = tPP.StID)"
        sbSql = sbSql & " WHERE (tP.Mandant = " & man.Id & ")"
        sbSql = sbSql & " AND (tPP.Artikelnummer = " & SqlStrings.ToSqlString(artikel) & ")"
        sbSql = sbSql & " AND (tPP.AuspraegungID = " & auspraegungId & ")"
        sbSql = sbSql & " AND (tPPCh.Charge = " & SqlStrings.ToSqlString(charge) & ")"
        sbSql = sbSql & " AND (tP.Aktiv = -1)"
        sbSql = sbSql & " ORDER BY (tP.GUID)"

        updateCount = 0
        oldGuid = Nothing
        recordset = CType(man.MainDevice, GenericDevice).GenericConnection.OpenRecordset(sbSql, False)
        Do While Not recordset.EOF
          ' Only the first row of each pallet is written, so every pallet is set inactive and
          ' counted once.
          If ConversionHelper.ToString(recordset("GUID")) <> oldGuid Then
            updateCount += 1

            recordset("Aktiv") = CShort(0) '-1=True; 0=False; NULL=False
            recordset.Update()

            oldGuid = ConversionHelper.ToString(recordset("GUID"))
          End If

          recordset.MoveNext()
        Loop
        recordset.Close()
        recordset.Dispose()
        sbSql = String.Empty
      End If
      'Aktualisierung und Protokollierung des Inaktiv-Status
      'Für die angegebene Charge
      countUpdated = updateCount
      ' The batch row is flagged inactive with -1 inside the same transaction as the pallet
      ' updates.
      sbSql = "UPDATE ELBELORChargen"
      sbSql = sbSql & " SET USER_IstInaktiv=" & CShort(-1)
      sbSql = sbSql & " WHERE (Mandant=" & man.Id & ")"
      sbSql = sbSql & " AND (Artikel=" & SqlStrings.ToSqlString(artikel) & ")"
      sbSql = sbSql & " AND (AuspraegungID = " & auspraegungId & ")"
      sbSql = sbSql & " AND (Charge=" & SqlStrings.ToSqlString(charge) & ")"
      CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sbSql, False, False)

      'Datenbank-Transaktion übertragen, da Freigabe erfolgreich
      If tATrans Then
        ' Committing clears tATrans so the Catch block does not roll back a finished transaction.
        CType(man.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
        tATrans = False
      End If

      ChargeInaktivSetzen = True

      Exit Function

    Catch

      ' The recordset is closed while ignoring any further error, so that the rollback and rethrow
      ' below still happen.
      Try
        If recordset IsNot Nothing Then
          recordset.Close()
          recordset.Dispose()
          recordset = Nothing
        End If
      Catch

      End Try

      'Datenbank-Transaktion abbrechen, da Freigabe fehlgeschlagen
      If tATrans Then
        ' Undoes the pallet and batch updates together before the original exception is rethrown.
        CType(man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
        tATrans = False
      End If

      Throw
    End Try

  End Function

#End Region

  ''' <summary>
  ''' Ändert die Charge des selektierten Fertigungsauftrags auf eine neue
  ''' </summary>
  Public Shared Sub Chargenwechsel(ByVal man As Mandant, artikel As String, auspraegungId As Integer, maschinennummer As String, faid As Integer, ByRef langtext As String, ByRef errors As ApplicationStateInfo)

    Dim verfDatum As Date
    Dim ch As ChargenItem

    ' When the caller passes no long text, a default built from resource 1011 and the user name is
    ' used. Because langtext is ByRef, the caller sees the default.
    If Info.IsNullOrEmpty(langtext) Then
      langtext = basNLSConst.LoadResString(1011).ReplaceString(man.Benutzer.Name)
    End If

    'Keine Verfalldatum eintragen
    verfDatum = Date.MinValue

    ' The batch number is left empty and handed to CreateCharge. The item carries no expiry date
    ' (Date.MinValue), the machine, the production order id and the current shift id and number.
    ch = New ChargenItem(man, artikel, auspraegungId, "")
    With ch

      .Verfallsdatum = verfDatum

      .Langtext = langtext
      .ErstelltDatum = Now
      .MaschinenNr = maschinennummer
      .FaBelID = faid
      .SchichtID = CurrentSchichtID(man)
      .Schichtnummer = CurrentSchichtNummer(man)
    End With

    ch = CreateCharge(man, ch, String.Empty, False, man.UserDefinedFieldManager.GetUserDefinedFields("Charge"), errors, True)

  End Sub

  ''' <summary>
  ''' Builds one print entry per row of pending print jobs for the batch marker. Each entry stores
  ''' its print job id, and an entry is added only if an entry with the same string form is not
  ''' already in the collection.
  ''' </summary>
  Public Shared Function ProbenEtiketten(ByVal man As Mandant, ByVal errors As ApplicationStateInfo) As ChargeDruckCollection

    Dim chargedruckliste As New ChargeDruckCollection()
    Dim chargedruck As ChargeDruck

    Try
      'Select and Print
      Using reader As IGenericReader = RVBBasicSql.PrintChargenSerienNrSelectCommand(man, My.Resources.ChargeKennzeichen).ExecuteReader()
        Do While reader.Read()
          chargedruck = New ChargeDruck(man, reader.GetString("Artikelnummer"), reader.GetInt32("AuspraegungID"), reader.GetString("ChargeSerienNr"), reader.GetString("Drucker"), reader.GetString("Bericht"), reader.GetInt16("AnzahlEtiketten"), reader.GetBoolean("DruckMitVorschau"))
          chargedruck.setDruckJobID(reader.GetInt32("ID"))
          If Not chargedruckliste.Contains(chargedruck.ToString()) Then
            chargedruckliste.Add(chargedruck)
          End If
        Loop
      End Using
    Catch ex As Exception
      ' A failure is logged into errors instead of being thrown, so the caller receives the
      ' entries collected up to that point.
      Call Global.belnetor.OfficeLine.Integration.BasicFunctions.LogError(ex, errors)
    End Try

    Return chargedruckliste

  End Function

End Class
