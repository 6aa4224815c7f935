' Refills a picking store from MDE data in two modes: by demand, from released source documents,
' or by stock, from per-place stock limits. Each prepare step fills working rows for the current
' ConnID through _mrsArtikelLagerMengen, recalculates them and deletes rows left with no quantity.
' Each matching execute step then creates the picking target documents inside one database
' transaction. PrepareData and ExecuteData switch the two halves on or off. Load runs only when
' PrepareData is off, and it rebuilds the list of loaded MDE documents from working rows that
' already exist.
#Region " Imports "

Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.Sage100.Integration.Reservierung
Imports belnetor.OfficeLine.Integration.Chargen
Imports Renlarex.OfficeLine.Data
Imports belnetor.Shared
Imports belnetor.OfficeLine.Shared.Application
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.Mde
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.MDE
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Shared
Imports belnetor.Sage100.Wawi.Mde
Imports belnetor.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.Extension
Imports Renlarex.Core.Tools

#End Region

#Region " Klasse MdeKommLagerFuellen "
Partial Public Class MdeKommLagerFuellen
    Implements IDisposable

    ''' <summary>
    ''' Creates empty collections for target documents, cached article helpers and batch stocks, so
    ''' that later steps can add to them without checking for Nothing.
    ''' </summary>
    Private Sub InitializeObjects()

        _mdeSollBelege = New MdeBelege

        ' Article helpers are cached by a string key so that each article is loaded once per run;
        ' GetArtikelHelperOl fills this cache.
        _artikelHelperOlList = New Dictionary(Of String, ArtikelHelperOL)

        ' Both batch dictionaries start empty; GetChargenbestaende removes blocked batches from
        ' _chargenBestand by a composite key.
        _sollChargen = New Dictionary(Of String, ChargenBestandsItem)
        _chargenBestand = New Dictionary(Of String, ChargenBestandsItem)

    End Sub

    ''' <summary>
    ''' Reconstructs the set of target MDE documents from working rows left by an earlier
    ''' preparation, so that the execute step can run without preparing again.
    ''' </summary>
    Private Sub Load()

        ' When preparation is switched on, the prepare methods build the document list instead, so
        ' nothing is loaded here.
        If PrepareData Then
            Exit Sub
        End If

        ' Only rows of this connection that still carry a positive stock quantity and a positive
        ' base quantity are read.
        Dim strSql As New Text.StringBuilder

        ' Strings zusammensetzen
        strSql.AppendFormat("ConnID = {0} and (MengeLager > 0) AND (MengeBasis > 0)", ConnID)
        ' Aktualisieren
        OpenArtikelLagerMengenRecordset(strSql.ToString)

        ' The positions map and the Guid filter are rebuilt from scratch, so data from an earlier
        ' call does not leak into this one.
        _mdePositionen = New Dictionary(Of String, MdeBelegPosition)
        _filterMdePos = New List(Of String)

        Dim sCompKey As String
        Dim lstBelege As New List(Of String)

        ' Beim Laden von MDE Belegen, bekommen die einzelnen MDE-Belege Positionen zugewiesen,
        ' deren Schluessel in folgender Reihenfolge aufgebaut wird
        '"MachineID" & ":" & "SessionID" & ":" & "MdeBelID"

        ' Gehe alle Recordset-positionen von abaTmpMdeKommissionierlagerFuellen durch
        ' sehe ob es in abaMdeBelegePositionen schon Positionen für diese gibt.
        ' Lade diese, wenn noch nicht geschehen


        Dim strComp As String

        ' Walks every working row once; the two lists gathered here stay free of duplicates
        ' because each value is checked before it is added.
        While Not (_mrsArtikelLagerMengen.BOF Or _mrsArtikelLagerMengen.EOF)

            ' Only rows linked to an MDE position by a Guid, and not entered by hand, point back
            ' to an existing document; manual rows are skipped.
            If Not String.IsNullOrWhiteSpace(ConversionHelper.ToString(_mrsArtikelLagerMengen.GetValue("Guid"))) And Not ConversionHelper.ToBoolean(
                _mrsArtikelLagerMengen.GetValue("IstManuell")) Then

                'CompKey finden, wenn nicht gefunden Fehler ausloesen
                strSql = New Text.StringBuilder

                ' RowGuid is converted to text so that it can be compared with the Guid string
                ' stored in the working row.
                strSql.AppendFormat("CONVERT(varchar(max), RowGuid) = {0}", SqlStrings.ToSqlString(
                        ConversionHelper.ToString(_mrsArtikelLagerMengen.GetValue("Guid"))))

                ' Builds the composite document key, for example MachineID PC01, SessionID 5 and
                ' MdeBelID 123 give "PC01:5:123", the layout that is split again further down.
                strComp = "MachineID + ':' + CONVERT(varchar(max), SessionID) + ':' + CONVERT(varchar(max), MdeBelID)"

                ' The read is uncommitted, so positions that other sessions have written but not
                ' yet committed are also found.
                sCompKey = Mandant.MainDevice.Lookup.GetString(strComp, "abaMdeBelegePositionen with (readuncommitted)", strSql.ToString)

                ' A linked row without a matching position is treated as inconsistent data and
                ' ends the whole load with an exception.
                If String.IsNullOrWhiteSpace(sCompKey) Then
                    Throw New OfficeLineException($"MdeBeleg für Guid '{ConversionHelper.ToString(_mrsArtikelLagerMengen.GetValue("Guid"))}' (MDE-Position) nicht gefunden")
                End If

                If Not lstBelege.Contains(sCompKey) Then
                    lstBelege.Add(sCompKey)
                End If

                ' Collects each distinct position Guid in _filterMdePos, so that only those
                ' positions are treated as belonging to this run.
                If Not _filterMdePos.Contains(
                    ConversionHelper.ToString(_mrsArtikelLagerMengen.GetValue("Guid"))) Then
                    _filterMdePos.Add(ConversionHelper.ToString(_mrsArtikelLagerMengen.GetValue("Guid")))
                End If

            End If

            _mrsArtikelLagerMengen.MoveNext()
        End While

        ' Rewinds the recordset so that later steps can walk it again from the first row.
        _mrsArtikelLagerMengen.MoveFirst()

        ' Durch MdeBelegLlist gehen und laden
        Dim strSeperator As String = ":"

        For Each strBeleg As String In lstBelege

            ' Splitting "PC01:5:123" on the colon gives MachineID "PC01", SessionID 5 and MdeBelID
            ' 123, in the order the lookup built them.
            Dim arrBelegkey As String() = strBeleg.Split(strSeperator.ToCharArray)

            Dim mdeKommBeleg As New MdeBeleg
            mdeKommBeleg.Initialize(_mandant, Integration.BasicFunctions.ManJahr, "")
            ' A document that fails to load is skipped silently here, while the demand preparation
            ' reports such a failure as an error.
            If mdeKommBeleg.Load(ConversionHelper.ToString(arrBelegkey(0)),
                                ConversionHelper.ToInt32(arrBelegkey(1)),
                                CType(arrBelegkey(2), Long), MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD,
                                BelegBasic.Belegausgabeart.Anzeigeliste) Then
                AddSollbeleg(mdeKommBeleg)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the stock-based preparation and execution in sequence; any exception that reaches this
    ''' level is logged and rethrown to the caller.
    ''' </summary>
    Private Sub ExecuteByBestand()

        Try
            PrepareDataByBestand()
            ExecuteDataByBestand()
        Catch ex As Exception
            LogError(ex, Errors)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Runs the demand-based preparation and execution in sequence; exceptions are logged and
    ''' rethrown, so the caller sees the failure.
    ''' </summary>
    Private Sub ExecuteByBedarf()

        Try
            PrepareDataByBedarf()
            ExecuteDataByBedarf()
        Catch ex As Exception
            LogError(ex, Errors)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Loads every released MDE source document that matches the user filters and the delivery date
    ''' window, then derives the refill quantities from minimum or maximum stock, current stock and,
    ''' if needed, batch stock.
    ''' </summary>
    Private Sub PrepareDataByBedarf()

        Dim lng_QuellAnz As Integer
        Dim intMax As Integer

        Dim rs As IGenericRecordset
        Dim mdeKommBeleg As MdeBeleg

        Dim _blnCancel As Boolean = False

        If Not PrepareData Then
            Return
        End If

        Try

            ' The positions map is reset, so each preparation starts without positions from an
            ' earlier run.
            _mdePositionen = New Dictionary(Of String, MdeBelegPosition)

            RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.SollbelegeWerdenErmittelt))
            ' With the target store filter on, the counting is limited to the target place, store,
            ' site and picking zone; otherwise those four arguments are passed empty or as zero.
            If (MdeQuellbelegeFilternZiellager) Then
                lng_QuellAnz = CountSollbelege(False, _verkaufSollbelege, False, _komSollbelege, _ppsSollbelege,
                                               GetUserFilterMdeQuellbelegarten, _mdeKommLagerPropertyId, _mdeQuellbelegartenLieferterminZeitraumTage, _zielLagerplatzId, _ziellager, _zielStandort, _zielKommissionierzone)
            Else
                lng_QuellAnz = CountSollbelege(False, _verkaufSollbelege, False, _komSollbelege, _ppsSollbelege,
                                               GetUserFilterMdeQuellbelegarten, _mdeKommLagerPropertyId,
                                               _mdeQuellbelegartenLieferterminZeitraumTage, 0, "", "", "")
            End If

            ' With no matching source documents there is nothing to refill, so a warning is
            ' recorded instead of an error and the method returns.
            If lng_QuellAnz <= 0 Then

                Errors.AppendWarning(5405, My.Resources.KeineFreigegebenenMDESollbelegeErmittelt)
                RaiseEvent StatusReset(Me, New EventArgs)

                Exit Sub
            End If


            intMax = 0


            Dim strSQL As String
            ' The record source uses the same filter choice as the counting above, so the count
            ' and the loaded rows describe the same set.
            If (MdeQuellbelegeFilternZiellager) Then
                strSQL = MdeKommLagerFuellenDataProvider.GetRecordSourceByBedarf(Mandant, False, _verkaufSollbelege, False,
                                                                                 _komSollbelege, _ppsSollbelege,
                                                                                 GetUserFilterMdeQuellbelegarten,
                                                                                 0, _mdeQuellbelegartenLieferterminZeitraumTage, True, ArtikelMitPickplatz,
                                                                                 _zielLagerplatzId, _ziellager,
                                                                                 _zielStandort, _zielKommissionierzone)
            Else
                strSQL = MdeKommLagerFuellenDataProvider.GetRecordSourceByBedarf(Mandant, False, _verkaufSollbelege, False,
                                                                                 _komSollbelege, _ppsSollbelege,
                                                                                 GetUserFilterMdeQuellbelegarten,
                                                                                 0, _mdeQuellbelegartenLieferterminZeitraumTage, True, ArtikelMitPickplatz,
                                                                                 0, "",
                                                                                 "", "")
            End If


            rs = _mandant.MainDevice.GenericConnection.OpenRecordset(strSQL, False)

            ' Moving to the last row and back makes the recordset report its full RecordCount,
            ' which sizes the progress meter; an empty set leaves the meter at zero.
            If Not (rs.BOF Or rs.EOF) Then
                rs.MoveLast()
                rs.MoveFirst()
                intMax = rs.RecordCount
            End If


            RaiseEvent StatusReset(Me, New EventArgs)

            RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.SollbelegeWerdenErmittelt, intMax))

            '--------------------------------------------------------------------------------

            Do While Not rs.EOF

                ' The flag is local and is checked on every pass before the next document is
                ' loaded.
                If _blnCancel Then
                    Errors.AppendWarning(5405, My.Resources.ErrorCanceledByUser)
                    Exit Do
                End If

                mdeKommBeleg = New MdeBeleg
                mdeKommBeleg.Initialize(_mandant, Integration.BasicFunctions.ManJahr, "")
                ' Each row names one document by MachineID, SessionID and MdeBelID; the document
                ' is loaded for display without saving.
                If mdeKommBeleg.Load(
                ConversionHelper.ToString(rs.Item("MachineID")),
                ConversionHelper.ToInt32(rs.Item("SessionID")), CType(rs.Item("MdeBelID"), Long),
                MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, BelegBasic.Belegausgabeart.Anzeigeliste) Then
                    AddSollbeleg(mdeKommBeleg)
                Else
                    ' A single document that fails to load stops the loop and records an error,
                    ' which later makes the execute step roll back.
                    Errors.AppendError(5405, My.Resources.errBelegLoadFailed & " " &
                                       mdeKommBeleg.Errors.GetDescriptionSummary)
                    mdeKommBeleg.Dispose()
                    Exit Do
                End If

                rs.MoveNext()
                RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
            Loop

            rs.Close()


            RaiseEvent MeterRemove(Me, New EventArgs)

            ' Removes working rows with zero quantity before the quantities are recalculated.
            MdeKommLagerFuellenDataProvider.DeleteMengeNull(Mandant, ConnID)

            ' If a recordset is already open, it is reopened so that it reflects the rows just
            ' deleted.
            If _mrsArtikelLagerMengen IsNot Nothing Then
                OpenArtikelLagerMengenRecordset("")
            End If

            ' The two modes are exclusive: either quantities are raised up to the maximum stock
            ' limit, or they are calculated from minimum stocks.
            If AuffuellenAufLagerbestandsgrenzeMaximum Then
                RecalcMengenByLagerbestandsgrenze()
            Else
                CalculateMindestbestaende()
            End If

            ' Current stock is calculated after the target quantities and is then used to cut the
            ' quantities back in the next step.
            CalculateLagerbestand()

            RecalcMengenByLagerbestand()

            ' The recordset is closed and reopened so that the batch step below and the cleanup
            ' read the recalculated values.
            If _mrsArtikelLagerMengen IsNot Nothing Then
                _mrsArtikelLagerMengen.Close()
                _mrsArtikelLagerMengen = Nothing
            End If
            OpenArtikelLagerMengenRecordset("")

            ' Batch stocks are read only when batches are chosen by oldest best-before date.
            If ChargenMode = MdeKommissionierlagerChargenMode.OldestMhd Then
                GetChargenbestaende()
            End If

            ' Removes only rows whose stock quantity and base quantity are both zero or below.
            MdeKommLagerFuellenDataProvider.ClearTables(Mandant, ConnID,
                                                        " ((abaTmpMdeKommissionierlagerFuellen.MengeLager <= 0) AND (abaTmpMdeKommissionierlagerFuellen.MengeBasis <= 0))")

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Reads batch stocks and then drops every batch whose release flag is set and false; batches
    ''' with no release flag stay available.
    ''' </summary>
    Private Sub GetChargenbestaende()

        ReadChargenbestaende()

        ' The filtered list is copied before the loop, because entries cannot be removed from a
        ' dictionary while its values are being enumerated.
        Dim chargenBestand = _chargenBestand.Values.Where(Function(p) (p.IstFreigegeben.HasValue AndAlso
            Not p.IstFreigegeben.Value)).ToList

        For Each chB As ChargenBestandsItem In chargenBestand
            ' Builds the key as place, article, variant and batch joined by "::", for example
            ' "12::A100::0::CH1"; a key that does not match the stored one leaves the entry in
            ' place without an error.
            Dim strkey As String = chB.PlatzId.ToString & "::" & chB.Artikelnummer & "::" &
                                   chB.AuspraegungId.ToString & "::" & chB.Charge

            _chargenBestand.Remove(strkey)
        Next

    End Sub

    ''' <summary>
    ''' Creates the picking target documents for the demand mode inside one transaction and reports
    ''' how many were created.
    ''' </summary>
    Private Sub ExecuteDataByBedarf()

        Dim _intMDECount As Integer

        Dim _trans As Boolean


        ' When execution is switched off, only the prepared data remains and no documents are
        ' written.
        If Not ExecuteData Then
            Exit Sub
        End If

        Try

            'Transaktion starten
            _mandant.MainDevice.GenericConnection.BeginTransaction()
            ' The flag records that a transaction is open, so that exactly one commit or rollback
            ' follows.
            _trans = True

            ' Sollbelege erstellen
            _intMDECount = 0

            ' The count is passed by reference and increased by the method for each document it
            ' creates.
            CreateSollbelegeKommissionierung(_intMDECount)

            ' Any error recorded while creating the documents undoes all of them; the flag is
            ' cleared so that the commit below is skipped.
            If Errors.NumberOfErrors > 0 Then
                If _trans Then
                    _mandant.MainDevice.GenericConnection.RollbackTransaction()
                    _trans = False
                End If
            End If

            If _trans Then
                _mandant.MainDevice.GenericConnection.CommitTransaction()
                _trans = False
            End If

            ' The message is shown even after a rollback and passes on whatever count the creation
            ' step returned.
            Message.DoMessageBox(250200560, _intMDECount)
        Catch ex As Exception
            Throw
        Finally
            ' Reached with the flag still set only when an exception skipped both the commit and
            ' the rollback, so the open transaction is undone before the exception continues.
            If (_trans) Then
                _mandant.MainDevice.GenericConnection.RollbackTransaction()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Finds storage places whose stock has fallen below their limits and writes one refill row per
    ''' place, then recalculates the quantities against current stock; errors are logged and not
    ''' rethrown.
    ''' </summary>
    Private Sub PrepareDataByBestand()

        Dim intLagerplatzMax As Integer

        Dim intMax As Integer
        Dim strSQL As String

        Dim rs As IGenericRecordset

        Dim sbWhere As Text.StringBuilder

        Dim _blnCancel As Boolean = False

        If Not PrepareData Then
            Return
        End If
        Dim cmd As IGenericCommand

        Try


            _mdePositionen = New Dictionary(Of String, MdeBelegPosition)

            ' With manual place assignment, the counts use all four target values; otherwise only
            ' the target store is used.
            If _lagerplatzzuordnungsArt = MdeKommLagerplatzZuordnungsart.MdeKommLagerplatzZuordnungsartManuell Then

                intLagerplatzMax = LagerplatzbestandsGrenzenDataProvider.CountLagerplatzbestandsGrenzen(_mandant, _zielStandort, _zielKommissionierzone, _ziellager, _zielLagerplatzId, "", 0, True)

                intMax = LagerplatzbestandsGrenzenDataProvider.CountVwMdeKommLagerFuellenBestand(_mandant, _zielStandort, _zielKommissionierzone, _ziellager, _zielLagerplatzId, "", 0, True)

            Else
                intLagerplatzMax = LagerplatzbestandsGrenzenDataProvider.CountLagerplatzbestandsGrenzen(_mandant, "", "", _ziellager, 0, "", 0, True)
                intMax = LagerplatzbestandsGrenzenDataProvider.CountVwMdeKommLagerFuellenBestand(_mandant, "", "", _ziellager, 0, "", 0, True)
            End If

            ' Without any stock limits nothing can fall short, so a warning is recorded and the
            ' method returns.
            If (intLagerplatzMax <= 0) Then

                Errors.AppendWarning(5405, My.Resources.KeineLagerbestandsgrenzenErmittelt)
                RaiseEvent StatusReset(Me, New EventArgs)

                Exit Sub
            End If

            ' Stock limits exist, but no place currently needs stock, so the method stops with a
            ' different warning.
            If (intMax <= 0) Then

                Errors.AppendWarning(5405, My.Resources.KeineNachzufuellendenLagerplaetzeErmittelt)
                RaiseEvent StatusReset(Me, New EventArgs)

                Exit Sub
            End If

            RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.NachzufuellendeLagerplaetzeWerdenErmittelt))

            intMax = 0

            ' The select command receives all four target values in either assignment mode.
            cmd = LagerplatzbestandsGrenzenDataProvider.getVwMdeKommLagerFuellenBestandSelectCommand(_mandant, _zielStandort, _zielKommissionierzone, _ziellager, _zielLagerplatzId, "", 0, True)

            rs = _mandant.MainDevice.GenericConnection.OpenRecordset(cmd.DynamicSql, False)

            ' The recordset is moved to the end and back to obtain RecordCount for the progress
            ' meter.
            If Not (rs.BOF Or rs.EOF) Then
                rs.MoveLast()
                rs.MoveFirst()
                intMax = rs.RecordCount
            End If

            RaiseEvent StatusReset(Me, New EventArgs)

            RaiseEvent MeterInit(Me,
                                 New TaskMeterInitEventArgs(My.Resources.NachzufuellendeLagerplaetzeWerdenErmittelt, intMax))

            '--------------------------------------------------------------------------------

            Do While Not rs.EOF

                If _blnCancel Then
                    Errors.AppendWarning(5405, My.Resources.ErrorCanceledByUser)
                    Exit Do
                End If

                '----------------------------------------------------------------------------
                ' keine Lagerplaettze, die zu wenig haben auf ein Lager mit momentan Bestand
                ' =0 Bestand oder Basis Bestand zu wenig zur Kompensation
                ' Lagerplätze die nach EndeBestand noch über owrHighLevl sind, brauchen kein nachschub
                '----------------------------------------------------------------------------

                AddLpNachfuellMenge(rs)

                '----------------------------------------------------------------------------
                ' Lagerplatzbestands Informationen, die für aktuellen Kommmissionierung Stammartikel/ Lagerplaetze in neuem Bestand
                ' Abgefragt wurde, sichern
                '----------------------------------------------------------------------------

                AddLpBestandRecord(rs)

                rs.MoveNext()
                RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
            Loop

            rs.Close()


            RaiseEvent MeterRemove(Me, New EventArgs)

            '-----------------------------------------------------------
            'Loeschen der Datensaetze, mit MengeLager<=0 oder MengeBasis<=0

            sbWhere = New Text.StringBuilder
            ' The delete is limited to this connection and client, so working rows of other
            ' sessions are not affected.
            sbWhere.AppendFormat("ConnID={0} AND Mandant={1}", ConnID, _mandant.Id)
            ' A row is deleted here when either quantity is zero or below, a wider rule than the
            ' cleanup at the end, which needs both.
            sbWhere.Append(" AND ((MengeLager <= 0) OR (MengeBasis <= 0))")

            strSQL = "DELETE FROM abaTmpMdeKommissionierlagerFuellen WHERE " & sbWhere.ToString()
            _mandant.MainDevice.GenericConnection.ExecuteNonQuery(strSQL)

            ' Reopens an existing recordset so that it no longer holds the deleted rows before
            ' recalculating.
            If _mrsArtikelLagerMengen IsNot Nothing Then
                OpenArtikelLagerMengenRecordset("")
            End If

            ' Cuts the refill quantities down to what current stock can supply.
            RecalcMengenByLagerbestand()

            If _mrsArtikelLagerMengen IsNot Nothing Then
                _mrsArtikelLagerMengen.Close()
                _mrsArtikelLagerMengen = Nothing
            End If

            MdeKommLagerFuellenDataProvider.ClearTables(Mandant, ConnID,
                                                        " ((abaTmpMdeKommissionierlagerFuellen.MengeLager <= 0) AND (abaTmpMdeKommissionierlagerFuellen.MengeBasis <= 0))")


        Catch ex As Exception
            ' Errors are logged and not rethrown, so the calling method continues with execution.
            LogError(ex, Errors)
        End Try

    End Sub

    ''' <summary>
    ''' Same transaction pattern as the demand mode, but an exception is only logged; the finally
    ''' block still rolls back an open transaction.
    ''' </summary>
    Private Sub ExecuteDataByBestand()

        Dim _intMDECount As Integer
        Dim _trans As Boolean

        If Not ExecuteData Then
            Exit Sub
        End If

        Try

            ' Opens the working recordset before the transaction starts, so that the document
            ' creation can read the prepared quantities.
            OpenArtikelLagerMengenRecordset("")


            'Transaktion starten
            _mandant.MainDevice.GenericConnection.BeginTransaction()
            _trans = True

            ' Sollbelege erstellen
            _intMDECount = 0

            CreateSollbelegeKommissionierung(_intMDECount)

            ' Any recorded error rolls back all documents created in this run.
            If Errors.NumberOfErrors > 0 Then
                If _trans Then
                    _mandant.MainDevice.GenericConnection.RollbackTransaction()
                    _trans = False
                End If
            End If

            If _trans Then
                _mandant.MainDevice.GenericConnection.CommitTransaction()
                _trans = False
            End If


            ' Reports the number of created documents; after a rollback this is whatever count the
            ' creation step returned.
            Message.DoMessageBox(250200560, _intMDECount)
        Catch ex As Exception
            LogError(ex, Errors)
        Finally
            ' Reached with the flag still set only after an exception that skipped both the commit
            ' and the rollback.
            If (_trans) Then
                _mandant.MainDevice.GenericConnection.RollbackTransaction()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Turns one shortfall row into a working row: target place, quantities in stock and base
    ''' units, and the derived store identifiers. Errors are logged, so one bad article does not
    ''' stop the caller's loop.
    ''' </summary>
    Private Sub AddLpNachfuellMenge(
        rs As IGenericRecordset)

        Dim artikelHelperOl As ArtikelHelperOL = Nothing
        Dim strArtikelnummer As String

        Try

            ' Despite its name, this flag means the row is skipped: it is set for an empty article
            ' number, an article without stock keeping, or a missing pick place.
            Dim bLoadArtikelInfos As Boolean = False

            strArtikelnummer = ConversionHelper.ToString(rs.Item("Artikelnummer"))

            ' Test hook: the assertion condition is false whenever this branch runs, so in debug
            ' builds execution stops at the configured test article.
            If ArtikelTestAktiv Then
                If String.Equals(strArtikelnummer, ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then
                    Debug.Assert(Not ArtikelTestAktiv, "Test aktiv.", "Methode: '{0}'  (Artikelnummer: '{1}')", System.Reflection.MethodBase.GetCurrentMethod().Name, ArtikelnummerTest)
                End If
            End If

            If strArtikelnummer <> "" Then

                'Artikelinformationen laden
                artikelHelperOl = GetArtikelHelperOl(strArtikelnummer, rs.GetInt32("AuspraegungId"))

                ' Errors from loading the article become an exception that the method's own catch
                ' logs.
                If artikelHelperOl.Errors.NumberOfErrors > 0 Then
                    Throw New OfficeLineException(artikelHelperOl.Errors.GetDescriptionSummary)
                End If
            Else
                bLoadArtikelInfos = True
            End If

            ' Wenn Lagerführung falsch, dann ueberspringen weil in MDE nicht bearbeitbar
            If Not bLoadArtikelInfos Then
                If Not artikelHelperOl.Lagerfuehrung Then
                    bLoadArtikelInfos = True
                End If
            End If

            'Wenn Pickplatz falsch, dann ueberspringen weil in MDE nicht bearbeitbar
            If Not bLoadArtikelInfos Then
                ' When articles must have a pick place, an article whose pick place ID is zero
                ' cannot be handled through MDE and is skipped.
                If _artikelMitPickplatz Then
                    If MdeBasicFunctions.GetArtikelPickPlatzID(_mandant, strArtikelnummer) = 0 Then
                        bLoadArtikelInfos = True
                    End If
                End If
            End If

            If bLoadArtikelInfos Then
                Exit Sub
            End If

            ' Opens the recordset on first use, because a new row is added directly to it.
            If _mrsArtikelLagerMengen Is Nothing Then
                OpenArtikelLagerMengenRecordset("")
            End If

            With _mrsArtikelLagerMengen
                .AddNew()

                .Item("ConnID") = ConnID
                .Item("Mandant") = _mandant.Id
                .Item("MdeBelegFarbeID") = -1
                .Item("MdeBelegFarbeIDHex") = ""
                .Item("Artikelnummer") = strArtikelnummer
                .Item("AuspraegungID") = artikelHelperOl.AuspraegungId
                .Item("Stuecklistentyp") = artikelHelperOl.StuecklistenTyp
                ' Starts from the rounded-down refill quantity; MengeBasis is that quantity
                ' converted to base units by the article helper.
                .Item("MengeLager") = rs.GetDecimal("NachfuellMengeAbgerundet")
                .Item("MengeBasis") = artikelHelperOl.GetMengeBasis(rs.GetDecimal("NachfuellMengeAbgerundet"))

                Dim intPlatz = 0

                ' In cumulated mode the target place comes from the article's own place, so rows
                ' for one article share it; otherwise the place of the shortfall row is used.
                If MdeSollbelegLagerposMode = MdeKommLagerSollbelegLagerposMode.LagerposModeKumuliert Then
                    intPlatz = GetZiellagerplatzId(artikelHelperOl.PlatzID)
                Else
                    intPlatz = rs.GetInt32("PlatzID")
                End If

                .Item("ZiellagerplatzID") = intPlatz
                Dim decMenge As Decimal = rs.GetDecimal("LagerplatzBestand")

                'Prüfung, ob Chargen vorhanden sind
                '---------------------------------------------------------------------------
                Dim decChargenbestand As Decimal = 0

                ' Sums the stock of batches whose release status is not allowed at the target
                ' place, so that this stock can be left out below.
                If ChargeMitArtikelvarianten Then
                    Using chargenReader As _
                                IGenericReader = SqlMdeKommLagerFuellen.GetChargenBestandFreigabeStatusNotAllowedSelectCommand _
                           (_mandant, strArtikelnummer,
                            artikelHelperOl.AuspraegungId,
                            intPlatz, FreigabeStatusZulaessigModusZiellager).ExecuteReader()
                        While (chargenReader.Read())

                            decChargenbestand += chargenReader.GetDecimal("Menge")

                        End While

                    End Using

                End If

                ' Only positive place stock is added, minus blocked batch stock; for example a
                ' refill of 20, place stock of 5 and 2 blocked give MengeLager 23, and MengeBasis
                ' is then converted again.
                If (decMenge > 0) Then
                    .Item("MengeLager") = .GetDecimal("MengeLager") + (decMenge - decChargenbestand)
                    .Item("MengeBasis") = artikelHelperOl.GetMengeBasis(CDec(.Item("MengeLager")))
                End If

                ' The sales quantity columns start equal to the computed quantities.
                .Item("MengeBasisVK") = .Item("MengeBasis")
                .Item("MengeLagerVK") = .Item("MengeLager")
                ' The source place is always the article's own place, whichever target place was
                ' chosen above.
                .Item("HerkunftslagerplatzID") = artikelHelperOl.PlatzID
                ' Store identifiers, site and picking zone are derived from the place IDs just
                ' written, so those IDs must be set first.
                .Item("HerkunftsLagerkennung") = LagerIntegration.Lagerplatz2Lagerkennung(
                    _mandant, CType(.Item("HerkunftslagerplatzID"), Int32))
                .Item("ZielLagerkennung") = LagerIntegration.Lagerplatz2Lagerkennung(
                    _mandant, CType(.Item("ZiellagerplatzID"), Int32))
                .Item("ZielStandort") = belnetor.Sage100.Integration.Lager.LagerData.GetStandort(_mandant, CType(.Item("ZiellagerplatzID"), Int32))
                .Item("ZielKommissionierzone") = belnetor.Sage100.Integration.Lager.LagerData.GetKommissionierzone(_mandant, CType(.Item("ZiellagerplatzID"), Int32))
                .Update()
            End With
        Catch ex As Exception
            ' Logged without rethrowing, so the caller continues with the next row.
            LogError(ex, Errors)
        End Try

    End Sub

End Class

#End Region
