' Reads, writes and deletes an MDE document header together with its property rows, its positions
' and, when RVB is active, a load-carrier container, in the table set picked by the save mode.
' Loading by guid first resolves the composite key (MachineID, SessionID, MdeBelID) with Guid2Key,
' then the key overload fills the header via data2Object and appends property rows via
' LoadEigenschaften. Save replaces positions and properties wholesale: it deletes them, writes the
' header, re-reads RowGuids and inserts the rows again, optionally inside its own transaction.
' Progress is reported through shared events, so every subscriber sees the progress of every Save
' call.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports System.Text

Public Class MdeBelegDataProvider

    ''' <summary>
    ''' Raised once per Save, with sender Nothing, carrying a label and the number of positions
    ''' about to be written.
    ''' </summary>
    Public Shared Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)

    ''' <summary>
    ''' Raised after each position has been saved, so a meter initialised with N steps receives N
    ''' updates on success.
    ''' </summary>
    Public Shared Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)

    ''' <summary>
    ''' Raised from Save's Finally block, so the meter is removed on failure as well as on success.
    ''' </summary>
    Public Shared Event MeterRemove As EventHandler(Of EventArgs)

    Public Shared Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)

    Public Shared Event StatusReset As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Resolves a row guid to the composite key for the table that saveMode selects. Returns False,
    ''' leaving the ByRef arguments untouched, when guid is empty, does not parse, or matches no row
    ''' of this Mandant. Only the first matching row is used.
    ''' </summary>
    Public Shared Function Guid2Key(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                    ByVal saveMode As MdeEnum.MDE_SAVE_MODE, _
                                    ByVal guid As String, ByRef machineId As String, ByRef sessionId As Integer, _
                                    ByRef mdeBelId As Int64) As Boolean

        Dim rowGuid As System.Guid
        ' Trimming single quotes lets a guid that is already quoted for SQL, such as "'…'", still
        ' parse.
        If String.IsNullOrEmpty(guid) OrElse Not System.Guid.TryParse(guid.Trim("'"c), rowGuid) Then
            Return False
        End If

        Dim sb As New Text.StringBuilder
        Dim tName As String = SqlMdeBeleg.GetTableName(saveMode)
        ' The ReadUnCommitted hint reads without waiting for locks, so a row written by an
        ' uncommitted transaction can also be found.
        sb.AppendFormat(" SELECT MachineID, SessionID, MdeBelID FROM {0} WITH (ReadUnCommitted) ", tName)
        ' The parsed Guid is formatted again, so only canonical guid text reaches the statement.
        sb.AppendFormat(" WHERE Mandant = {0} AND RowGuid = {1}", man.Id.ToString, SqlStrings.ToSqlString(rowGuid.ToString))
        Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sb.ToString)
            If reader.Read Then
                machineId = reader.GetString("MachineID")
                mdeBelId = reader.GetInt64("MdeBelID")
                sessionId = reader.GetInt32("SessionID")
                Return True
            End If
        End Using
        Return False

    End Function

    ''' <summary>
    ''' Unlike the key overload, an unknown guid does not raise an error here: the method simply
    ''' returns and mdeBeleg stays as it was. Only an empty or Nothing guid throws
    ''' ArgumentNullException.
    ''' </summary>
    Public Shared Sub Load( _
            ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                ByVal mdeBeleg As MdeBeleg, ByVal guid As String, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer)
        If String.IsNullOrEmpty(guid) Then
            Throw New ArgumentNullException("guid")
        End If


        Dim machineId As String = String.Empty
        Dim mdeBelId As Int64 = 0
        Dim sessionId As Integer = 0

        Try
            ' The key values are filled only when Guid2Key returns True, so the defaults above are
            ' never passed on.
            If Guid2Key(man, saveMode, guid, machineId, sessionId, mdeBelId) Then
                Load(man, mdeBeleg, machineId, sessionId, mdeBelId, saveMode, aenderungsNummer)
            End If
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Fills mdeBeleg from the header row for the given key and mode, then sets up the load-carrier
    ''' container and appends the property rows. Every failure, including "not found", is rethrown
    ''' as an OfficeLineException that carries mdeBelID and the inner message.
    ''' </summary>
    Public Shared Sub Load(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                ByVal mdeBeleg As MdeBeleg, ByVal machineID As String, ByVal sessionID As Integer, _
                ByVal mdeBelID As Long, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer)

        Dim reader As IGenericReader = Nothing
        Try
            Dim strSql As String = SqlMdeBeleg.MdeBelegSelect(man, machineID, sessionID, mdeBelID, saveMode, aenderungsNummer)
            reader = _
                man.MainDevice.GenericConnection.ExecuteReader(strSql)
            If reader.Read Then

                data2Object(man, mdeBeleg, reader)

                ' With RVB, the container is created by type name and initialised with the key
                ' just read from the header. In archive mode it is initialised but not loaded.
                If MdeBasicFunctions.HatRVB Then
                    mdeBeleg.LadungstraegerContainer = CType(ObjectFactory.Create("belnetor.OfficeLine.Wawi.RENROZO.Paletten, belnetor.OfficeLine.Wawi.RENROZO.Paletten.LadungstraegerContainer"), ILadungstraegerContainer)
                    mdeBeleg.LadungstraegerContainer.Init(mdeBeleg.MdeBelID, mdeBeleg.SessionId, mdeBeleg.MachineID)
                    If saveMode <> MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
                        If Not mdeBeleg.LadungstraegerContainer.Load(man, mdeBeleg.MdeBelID, mdeBeleg.SessionId, mdeBeleg.MachineID) Then
                            Throw New OfficeLineException(String.Format(My.Resources.errLoadMdeLadungstraeger, ""))
                        End If
                    End If
                Else
                    ' Without RVB, the container is cleared so that Save skips the container step.
                    mdeBeleg.LadungstraegerContainer = Nothing
                End If

            Else
                ' This exception is caught below and wrapped, so callers see its text inside
                ' ErrLoadMdeBeleg.
                Throw New OfficeLineException(My.Resources.ErrMdeBelegNotFound) 'Kein Beleg gefunden
            End If

            'Eigenschaften laden
            LoadEigenschaften(man, mdeBeleg, saveMode, aenderungsNummer)

        Catch ex As Exception
            ' The original exception type is not kept; only its message reaches the caller.
            Throw New OfficeLineException(String.Format(My.Resources.ErrLoadMdeBeleg, mdeBelID, ex.Message))
        Finally
            ' The header reader stays open until here, so LoadEigenschaften runs its query on the
            ' same connection while this reader is still open.
            ToolsErrors.DisposeReader(reader)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the property select for the header's key and mode and adds one entry per row.
    ''' Eigenschaften is not cleared first, so a second load into the same object adds the rows
    ''' again.
    ''' </summary>
    Private Shared Sub LoadEigenschaften(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                ByVal mdeBeleg As MdeBeleg, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer)
        Dim reader As IGenericReader = Nothing

        Try
            Dim strSql As String = SqlMdeBelegEigenschaften.EigenschaftenSelect(man, mdeBeleg, saveMode, aenderungsNummer)
            reader = man.MainDevice.GenericConnection.ExecuteReader(strSql)
            While reader.Read
                data2ObjectSubEigenschaften(man, mdeBeleg, reader)
            End While

        Catch ex As Exception
            Throw New OfficeLineException(String.Format(My.Resources.ErrLoadMdeBelegEigenschaften, ex.Message))
        Finally
            ToolsErrors.DisposeReader(reader)
        End Try
    End Sub


    ''' <summary>
    ''' The order matters: ids are assigned first, then positions and properties are deleted, then
    ''' the header is written, then its RowGuid is read back, and only then are properties,
    ''' positions and the container written. hasOwnTrans is reset after commit, so the Finally block
    ''' rolls back only when the commit was not reached.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdeBeleg As MdeBeleg, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal useOwnTrans As Boolean)
        Dim hasOwnTrans As Boolean = False

        Try
            If useOwnTrans Then
                man.MainDevice.GenericConnection.BeginTransaction()
                hasOwnTrans = True
            End If

            ' A header without a MachineID takes the name of the current computer.
            If String.IsNullOrEmpty(mdeBeleg.MachineID) Then
                mdeBeleg.MachineID = SystemInfoApi.ComputerName
            End If

            ' New ids are assigned only when MdeBelID is not positive. An existing document keeps
            ' its key. For a new one, a positive SessionId is kept: MdeBelID 0 with SessionId 5
            ' gets a new MdeBelID and keeps 5.
            If Not mdeBeleg.MdeBelID > 0 Then
                mdeBeleg.MdeBelID = MdeBasicFunctions.getNextMdeBelId
                If Not mdeBeleg.SessionId > 0 Then
                    mdeBeleg.SessionId = BasicFunctions.GetBelnetorTan(man, "abaMdeBelege", 1)
                End If
            End If

            ' Each archive save gets the next change number, so if the highest stored number for
            ' this key is 3, the header is written as 4.
            If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
                mdeBeleg.AenderungsNummer = GetMaxAenderungsNummer(man, mdeBeleg) + 1
            End If

            'Positionen löschen
            SqlMdeBeleg.DeleteMdePositionenCommand(man, mdeBeleg, saveMode).ExecuteNonQuery()
            'Eigenschaften löschen
            SqlMdeBeleg.DeleteMdeBelegEigenschaftenCommand(man, mdeBeleg, saveMode).ExecuteNonQuery()

            'Kopf speichern
            SqlMdeBeleg.SaveCommand(man, mdeBeleg, saveMode).ExecuteNonQuery()

            'RowGuid auf Kopf holen
            mdeBeleg.RowGuid = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBeleg.GetTableName(saveMode), SqlMdeBeleg.GetClause(man, mdeBeleg, saveMode).ToString, DBNull.Value))

            ' Properties are written after the header, and each property's RowGuid is looked up
            ' right after its own insert, using the clause for that property.
            For i As Integer = 0 To mdeBeleg.Eigenschaften.Count - 1
                Dim mdeEigenschaften As MdeObjektEigenschaft = mdeBeleg.Eigenschaften(i)
                SqlMdeBelegEigenschaften.SaveCommand(man, mdeBeleg, mdeEigenschaften, saveMode).ExecuteNonQuery()
                mdeEigenschaften.RowGuid = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBelegEigenschaften.getTableName(saveMode), SqlMdeBelegEigenschaften.getClause(man, mdeBeleg, mdeEigenschaften, saveMode).ToString, DBNull.Value))

                mdeEigenschaften = Nothing
            Next

            ' The step count equals the number of positions, which matches the one MeterUpdate
            ' raised per position below.
            RaiseEvent MeterInit(Nothing, New TaskMeterInitEventArgs(MdeConst.LoadResString(310), mdeBeleg.MdePositionen.Count))
            Dim pos As MdePositionen = mdeBeleg.MdePositionen
            ' Positions are saved one at a time with the same saveMode. Debug.Print runs only in
            ' builds where DEBUG is defined.
            For i As Integer = 0 To pos.Count - 1
                Dim position As MdeBelegPosition = pos(i)
                Debug.Print(i.ToString)
                MdeBelegPositionDataProvider.Save(man, position, saveMode)
                position = Nothing
                RaiseEvent MeterUpdate(Nothing, New TaskMeterUpdateEventArgs)
            Next

            ' INSERT Ladungsträger und Ladungsträgerdetails
            If saveMode <> MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
                ' The container is initialised again because the key may have just been assigned
                ' above. Archive saves never write the container.
                If Not mdeBeleg.LadungstraegerContainer Is Nothing Then
                    mdeBeleg.LadungstraegerContainer.Init(mdeBeleg.MdeBelID, mdeBeleg.SessionId, mdeBeleg.MachineID)
                    ' A False result aborts the save, and the transaction is rolled back when it
                    ' is owned here.
                    If Not mdeBeleg.LadungstraegerContainer.Save(man, Nothing) Then
                        Throw New OfficeLineException(String.Format(My.Resources.errSaveMdeLadungstraeger, ""))
                    End If
                End If
            End If

            ' Commit happens only after every step above has succeeded.
            If hasOwnTrans Then
                man.MainDevice.GenericConnection.CommitTransaction()
                hasOwnTrans = False
            End If
        Catch ex As Exception
            ' The exception is recorded in the document's own error list before it is rethrown
            ' unchanged.
            Tools.LogError(ex, mdeBeleg.Errors)
            Throw
        Finally

            ' MeterRemove is raised before any rollback runs.
            RaiseEvent MeterRemove(Nothing, New EventArgs)

            ' hasOwnTrans is still True here only when an exception skipped the commit.
            If hasOwnTrans Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                hasOwnTrans = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the document through one command, then clears the scan-error and ignored-stock temp
    ''' rows for the same Mandant, MachineId and MdeBelId. SessionId and saveMode do not limit those
    ''' temp deletes.
    ''' </summary>
    Public Shared Sub Delete(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdeBeleg As MdeBeleg, _
                             ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal useOwnTrans As Boolean)
        Dim hasOwnTrans As Boolean = False

        Try
            If useOwnTrans Then
                man.MainDevice.GenericConnection.BeginTransaction()
                hasOwnTrans = True
            End If

            'Eigenschaften und Positionen  löschen
            SqlMdeBeleg.DeleteMdeBelegCommand(man, mdeBeleg, saveMode).ExecuteNonQuery()

            ' A failure in the temp-table cleanup is swallowed, so the main delete is still
            ' committed.
            Try
                'Fehlerhafte (gescannte) Positionen löschen
                Dim sb As StringBuilder = New StringBuilder
                sb.AppendFormat("DELETE FROM {0} WHERE ", "abaTmpMDEGescanntePositionen")
                ' man.Id is formatted into the statement as it is, while MachineID goes through
                ' ToSqlString quoting.
                sb.AppendFormat("Mandant = {0}", man.Id)
                sb.AppendFormat(" AND MachineId = {0}", SqlStrings.ToSqlString(mdeBeleg.MachineID))
                sb.AppendFormat(" AND MdeBelId = {0}", mdeBeleg.MdeBelID)
                man.MainDevice.GenericConnection.ExecuteNonQuery(sb.ToString)

                'Ignorierte Lagerbestände löschen
                sb = New StringBuilder
                sb.AppendFormat("DELETE FROM {0} WHERE ", "abaTmpMDEIgnoreLagerBestand")
                sb.AppendFormat("Mandant = {0}", man.Id)
                sb.AppendFormat(" AND MachineId = {0}", SqlStrings.ToSqlString(mdeBeleg.MachineID))
                sb.AppendFormat(" AND MdeBelId = {0}", mdeBeleg.MdeBelID)
                man.MainDevice.GenericConnection.ExecuteNonQuery(sb.ToString)

            Catch ex As Exception

            End Try


            If hasOwnTrans Then
                man.MainDevice.GenericConnection.CommitTransaction()
                hasOwnTrans = False
            End If
        Catch ex As Exception
            Tools.LogError(ex, mdeBeleg.Errors)
            Throw
        Finally
            If hasOwnTrans Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                hasOwnTrans = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes only the header row identified by key, mode and change number. Exceptions pass
    ''' through unchanged and are not logged, unlike in Delete.
    ''' </summary>
    Public Shared Sub DeleteMdeBelegkopf(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal machineId As String, ByVal sessionId As Integer, ByVal mdeBelId As Long, _
                             ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer, ByVal useOwnTrans As Boolean)
        Dim hasOwnTrans As Boolean = False

        Try
            If useOwnTrans Then
                man.MainDevice.GenericConnection.BeginTransaction()
                hasOwnTrans = True
            End If

            'Belegkopf löschen
            SqlMdeBeleg.DeleteMdeBelegkopfCommand(man, machineId, sessionId, mdeBelId, saveMode, aenderungsNummer).ExecuteNonQuery()

            If hasOwnTrans Then
                man.MainDevice.GenericConnection.CommitTransaction()
                hasOwnTrans = False
            End If
        Catch ex As Exception
            Throw
        Finally
            If hasOwnTrans Then
                man.MainDevice.GenericConnection.RollbackTransaction()
                hasOwnTrans = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Always queries abaMdeArchivBelege, using the clause built for standard mode, whatever mode
    ''' the caller is working in. Save uses the result to number a new archive entry.
    ''' </summary>
    Public Shared Function GetMaxAenderungsNummer(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdeBeleg As MdeBeleg) As Integer
        Dim aendNr As Integer = 0

        aendNr = ConversionHelper.ToInt32(man.MainDevice.GenericConnection.Lookup.Max( _
         "AenderungsNr", "abaMdeArchivBelege", SqlMdeBeleg.GetClause(man, mdeBeleg, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD).ToString))


        Return aendNr
    End Function

    ''' <summary>
    ''' Runs the colour update directly, with no transaction or error handling of its own.
    ''' </summary>
    Public Shared Sub UpdateSollBelegFarbe(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdeBeleg As MdeBeleg, ByVal saveMode As MdeEnum.MDE_SAVE_MODE)

        SqlMdeBeleg.UpdateSollBelegFarbeCommand(man, mdeBeleg, saveMode).ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Copies the current row into mdeBeleg by column name, so every column read here has to be
    ''' present in the MdeBelegSelect result.
    ''' </summary>
    Private Shared Sub data2Object(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdeBeleg As MdeBeleg, ByVal reader As IGenericReader)

        mdeBeleg.MachineID = reader.GetString("MachineID")
        mdeBeleg.SessionId = reader.GetInt32("SessionID")
        mdeBeleg.MdeBelID = reader.GetInt64("MdeBelID")
        mdeBeleg.Belegjahr = reader.GetInt16("Belegjahr")
        mdeBeleg.Standort = reader.GetString("Standort")
        mdeBeleg.MdeBelegKennzeichen = reader.GetString("MdeBelegKennzeichen")
        mdeBeleg.MdeBelegArt = reader.GetString("MdeBelegArt")
        mdeBeleg.ScanModus = CType(reader.GetInt16("ScanModus"), MdeEnum.MDE_BELEG_SCAN_MODE)
        ' Belegkennzeichen and Belegart are set only when the row has a BelegKennzeichen;
        ' otherwise the object keeps its earlier values.
        If Not Info.IsNullOrEmpty(reader.GetString("BelegKennzeichen")) Then
            mdeBeleg.Belegkennzeichen = reader.GetString("BelegKennzeichen")
            mdeBeleg.Belegart = reader.GetString("BelegArt")
        End If
        mdeBeleg.VorgangID = reader.GetInt32("VorgangID")

        mdeBeleg.LagerJobID = reader.GetInt32("LagerJobID")
        mdeBeleg.Empfaenger = reader.GetString("Empfaenger")
        mdeBeleg.EmpfaengerILN = reader.GetString("EmpfaengerILN")
        mdeBeleg.Belegdatum = reader.GetDateTime("Belegdatum")
        mdeBeleg.MdeErfasser = reader.GetString("MdeErfasser")
        mdeBeleg.Bearbeiter = reader.GetString("Bearbeiter")
        mdeBeleg.Kostenstelle = reader.GetString("Kostenstelle")
        mdeBeleg.Kostentraeger = reader.GetString("Kostentraeger")
        mdeBeleg.lStatus = CType(reader.GetInt16("Status"), MdeEnum.MDE_BELEG_STATUS)
        mdeBeleg.Statusbearbeiter = reader.GetString("Statusbearbeiter")
        mdeBeleg.Statusdatum = reader.GetDateTime("Statusdatum")
        mdeBeleg.Bestellnummer = reader.GetString("Bestellnummer")
        mdeBeleg.BelegnummerELBELOR = reader.GetString("BelegnummerELBELOR")
        mdeBeleg.ReferenzTyp = reader.GetString("ReferenzTyp")
        mdeBeleg.Referenznummer = reader.GetString("Referenznummer")
        mdeBeleg.ReferenzBelId = reader.GetInt32("ReferenzBelId")
        mdeBeleg.ReferenzA0Empfaenger = reader.GetString("ReferenzA0Empfaenger")
        mdeBeleg.ReferenzA1AdressNr = reader.GetInt32("ReferenzA1AdressNr")
        mdeBeleg.BelIdELBELOR = reader.GetInt32("BelIdELBELOR")
        mdeBeleg.IstSollBeleg = reader.GetDBBoolean("IstSollBeleg")
        mdeBeleg.IstSammelbeleg = reader.GetDBBoolean("IstSammelbeleg")
        mdeBeleg.IstVerarbeitet = reader.GetDBBoolean("IstVerarbeitet")
        mdeBeleg.IstBearbeitet = reader.GetDBBoolean("IstBearbeitet")
        mdeBeleg.TransportEinheit = reader.GetString("TransportEinheit")
        mdeBeleg.TransporteinheitSchliessen = reader.GetDBBoolean("TransporteinheitSchliessen")
        mdeBeleg.Liefertermin = reader.GetDateTime("Liefertermin")
        mdeBeleg.FaBelID = reader.GetInt32("FaBelID")
        mdeBeleg.Projektnummer = reader.GetString("Projektnummer")
        mdeBeleg.ProjektMatchcode = reader.GetString("ProjektMatchcode")
        mdeBeleg.Endtermin = reader.GetDateTime("Endtermin")
        mdeBeleg.FarbeID = reader.GetInt32("FarbeID")
        mdeBeleg.FarbeIDHex = reader.GetString("FarbeIDHex")
        mdeBeleg.Memo = reader.GetString("Memo")
        mdeBeleg.InBearbeitung = reader.GetString("InBearbeitung")
        mdeBeleg.DefaultZiellagerplatzID = reader.GetInt32("DefaultZiellagerplatzID")
        mdeBeleg.LagerplatzID = reader.GetInt32("LagerplatzID")
        mdeBeleg.Matchcode = reader.GetString("Matchcode")
        mdeBeleg.ZielbelegDrucken = reader.GetInt16("ZielbelegDrucken")
        mdeBeleg.AnzahlGesamtElemente = reader.GetInt32("AnzahlGesamtElemente")

        ' Stored error and warning texts are appended to mdeBeleg.Errors under code 5400, so
        ' loading the same object twice records them twice.
        Dim errs As String = reader.GetString("MdeFehler")
        If Not String.IsNullOrEmpty(errs) Then
            mdeBeleg.Errors.AppendError(5400, errs)
        End If
        Dim warngs As String = reader.GetString("MdeWarnungen")
        If Not String.IsNullOrEmpty(warngs) Then
            mdeBeleg.Errors.AppendWarning(5400, warngs)
        End If

        ' These values are read through Item and ConversionHelper rather than through the typed
        ' getters used above.
        mdeBeleg.ReferenzMachineID = ConversionHelper.ToString(reader.Item("ReferenzMachineID"))
        mdeBeleg.ReferenzSessionId = ConversionHelper.ToInt32(reader.Item("ReferenzSessionId"))
        ' Any failure while reading ReferenzMdeBelID, such as a missing column or a value that
        ' does not convert, leaves it at 0.
        Try
            mdeBeleg.ReferenzMdeBelID = reader.GetInt64("ReferenzMdeBelID")
        Catch ex As Exception
            mdeBeleg.ReferenzMdeBelID = 0
        End Try

        'Erfassungzeiten
        mdeBeleg.MdeErfassungBeginn = ConversionHelper.ToDateTime(reader.Item("MdeErfassungBeginn"))
        mdeBeleg.MdeErfassungEnde = ConversionHelper.ToDateTime(reader.Item("MdeErfassungEnde"))

        ' Each user-defined field is filled from the column that has its Name. When the read
        ' fails, the field keeps its previous value.
        For Each ud As UserDefinedField In mdeBeleg.UserProperties
            Try
                ud.Value = reader.GetValue(ud.Name)
            Catch
            End Try
        Next
        mdeBeleg.RowGuid = reader.GetValue("RowGuid").ToString

    End Sub

    ''' <summary>
    ''' Adds one property named by the Eigenschaft column with its Wert. RowGuid is copied only when
    ''' the result set contains that column.
    ''' </summary>
    Private Shared Sub data2ObjectSubEigenschaften(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdeBeleg As MdeBeleg, ByVal reader As IGenericReader)

        Dim mdeBelegEigenschaft As MdeObjektEigenschaft = mdeBeleg.Eigenschaften.AddItem(reader.GetString("Eigenschaft"))
        mdeBelegEigenschaft.Wert = reader.GetString("Wert")
        If reader.Contains("RowGuid") Then
            mdeBelegEigenschaft.RowGuid = reader.GetValue("RowGuid").ToString
        End If
    End Sub

End Class
