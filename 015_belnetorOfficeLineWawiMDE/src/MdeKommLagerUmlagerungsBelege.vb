' Builds MDE target documents that move stock from the storage locations of one picking area
' (Quellbereich) to a base storage place of another (Zielbereich), driven by disposition demand up
' to a due date. After Initialize supplies the Mandant, connection id, message sink and error
' collection, a caller sets the areas, the date, the document type and the movement type, calls
' Validate, and then calls Execute. Execute clears two per-connection work tables and fills the
' first with one demand row per article and variant. It then expands each demand row into
' per-location allocation rows in the second table, and inside one transaction turns those rows
' into saved documents grouped by matchcode. Progress is reported through the meter and status
' events, and the work methods record failures in the shared Errors collection.
Imports belnetor.Mde
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Dacs
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic

''' <summary>
'''     A class  Object of the belnetor.OfficeLine.Wawi.MDE library
'''     Project:  OfficeLine.Wawi.MDE
''' </summary>
''' <remarks>
'''     Uebergeordnete Daten der Umlagerungsbelege
''' </remarks>
Public Class MdeKommLagerUmlagerungsBelege
    Implements IDisposable

    Public Event MessageBox As EventHandler(Of belnetor.OfficeLine.Integration.MessageBoxEventArgs)
    ''' <summary>
    ''' MeterInit, MeterUpdate and MeterRemove bracket each row loop: MeterInit is raised with the
    ''' loop's row count, MeterUpdate once per completed row, and MeterRemove only when the loop
    ''' method finishes without an exception.
    ''' </summary>
    Public Event MeterInit(sender As Object, e As TaskMeterInitEventArgs)
    Public Event MeterRemove(sender As Object, e As EventArgs)
    Public Event MeterUpdate(sender As Object, e As TaskMeterUpdateEventArgs)
    ''' <summary>
    ''' StatusSet and StatusReset wrap the query phase of the two calculation methods, before their
    ''' meters start.
    ''' </summary>
    Public Event StatusReset(sender As Object, e As EventArgs)
    Public Event StatusSet(sender As Object, e As TaskStatusSetEventArgs)

    ''' <summary>
    ''' Set by Initialize and used by every database access, including the MdeBelegart and
    ''' Lagerbewegungsart setters, so Initialize must run before those properties are assigned.
    ''' </summary>
    Private _man As Mandant
    ''' <summary>
    ''' Tags and filters the rows this instance writes to the two work tables, so each connection
    ''' only reads back and deletes its own rows.
    ''' </summary>
    Private _connID As Integer

    Friend WithEvents _message As Message

    Private _mdeProtokoll As MdeProtokoll
    ''' <summary>
    ''' Created by the constructor and cleared on dispose; the property recreates it if it is
    ''' Nothing.
    ''' </summary>
    Private _mdeSollBelege As MdeBelege

    ''' <summary>
    ''' When Initialize receives a collection, the caller and this class share it; Validate and
    ''' Execute clear it at their start, so anything the caller had put into it before is lost.
    ''' </summary>
    Private _errors As ApplicationStateInfo

    Private mcolMdePos As Dictionary(Of String, MdeBelegPosition)

    ''' <summary>
    ''' Both areas are values of ELBELORLagerorte.USER_MdeKomBereich: stock is taken from locations
    ''' of the source area and placed on the first base place of the target area.
    ''' </summary>
    Private _quellbereich As String
    Private _zielbereich As String
    ''' <summary>
    ''' Limits disposition rows by Liefertermin only when DateTimeHelper.IsValidDate accepts the
    ''' value; otherwise rows of every date count.
    ''' </summary>
    Private _bedarfstermin As Date
    Private _mdeBelegart As String
    Private _mdeBelegartBez As String
    Private _lagerbewegungsart As String
    Private _lagerbewegungsartBez As String
    ''' <summary>
    ''' Chooses the grouping key for documents: 0 groups by the source location's Lagerkennung, and
    ''' any other value groups by the location's Bezeichnung.
    ''' </summary>
    Private _mdeBelegmatchcodeArt As Byte
    ''' <summary>
    ''' When True, the disposition type labelled EK is added to the types the demand query sums.
    ''' </summary>
    Private _mitDispoEinkauf As Boolean

    Public Sub New()
        ' Only the document collection is created here; everything that needs the Mandant waits
        ' for Initialize.
        initializeObjects()
    End Sub

    Friend ReadOnly Property ArtikelTestAktiv() As Boolean
        Get
            Return False
        End Get
    End Property

    Friend ReadOnly Property ArtikelnummerTest() As String
        Get
            Return "CE100UF/35V1"
        End Get
    End Property

#Region "Properties"


    Public ReadOnly Property Man() As Mandant
        Get
            Return _man
        End Get
    End Property

    Public ReadOnly Property ConnID As Integer
        Get
            Return _connID
        End Get
    End Property

    Public Property Message As Message
        Get
            Return _message
        End Get
        Set(value As Message)
            _message = value
        End Set
    End Property

    Public Property Errors As ApplicationStateInfo
        Get
            ' Creates a collection on demand, so callers and the work methods never get Nothing,
            ' even after Initialize was given Nothing or Dispose cleared the field.
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
        Set(value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    Public ReadOnly Property MdeSollBelege As MdeBelege
        Get
            If _mdeSollBelege Is Nothing Then _mdeSollBelege = New MdeBelege
            Return _mdeSollBelege
        End Get
    End Property

    Public ReadOnly Property MdeProtokoll As MdeProtokoll
        Get
            ' Created on first access and then cached; because it reads _man, touching this
            ' property before Initialize passes Nothing to Initialize and to GetBelnetorTan.
            If (_mdeProtokoll Is Nothing) Then
                _mdeProtokoll = New MdeProtokoll
                _mdeProtokoll.Initialize(_man)
                ' JobID is fetched once, when the log object is created, so all later uses within
                ' this instance share the same value.
                _mdeProtokoll.JobID = BasicFunctions.GetBelnetorTan(_man, "abaMdeProtokoll", 1)
                _mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG
            End If

            Return _mdeProtokoll
        End Get
    End Property

    Public Property Quellbereich As String
        Get
            Return _quellbereich
        End Get
        Set(value As String)
            _quellbereich = value
        End Set
    End Property

    Public Property Zielbereich As String
        Get
            Return _zielbereich
        End Get
        Set(value As String)
            _zielbereich = value
        End Set
    End Property

    Public Property Bedarfstermin As Date
        Get
            Return _bedarfstermin
        End Get
        Set(value As Date)
            _bedarfstermin = value
        End Set
    End Property

    Public Property MdeBelegart As String
        Get
            Return _mdeBelegart
        End Get
        Set(value As String)
            ' String.Equals without a comparison argument is ordinal and case-sensitive, so only
            ' an identical value skips the lookup; a change of case, or a switch between Nothing
            ' and an empty string, still runs setMdeBelegart.
            If String.Equals(value, _mdeBelegart) Then Exit Property
            ' A new document type also overwrites Lagerbewegungsart with that type's default, so
            ' callers must assign Lagerbewegungsart after MdeBelegart to keep their own value.
            setMdeBelegart(value)
        End Set
    End Property

    Public ReadOnly Property MdeBelegartBez As String
        Get
            Return _mdeBelegartBez
        End Get
    End Property

    Public Property Lagerbewegungsart As String
        Get
            Return _lagerbewegungsart
        End Get
        Set(value As String)
            ' A code that the movement-type lookup rejects raises OfficeLineException and leaves
            ' both movement-type fields empty.
            If String.Equals(value, _lagerbewegungsart) Then Exit Property
            setLagerbewegungsart(value)
        End Set
    End Property

    Public ReadOnly Property LagerbewegungsartBez As String
        Get
            Return _lagerbewegungsartBez
        End Get
    End Property

    Public Property MdeBelegmatchcodeArt As Byte
        Get
            Return _mdeBelegmatchcodeArt
        End Get
        Set(value As Byte)
            _mdeBelegmatchcodeArt = value
        End Set
    End Property

    Public Property MitDispoEinkauf As Boolean
        Get
            Return _mitDispoEinkauf
        End Get
        Set(value As Boolean)
            _mitDispoEinkauf = value
        End Set
    End Property

#End Region 'properties

    ''' <summary>
    '''     Initialize Method of the OfficeLine.Wawi.MDE Class MdeKommLagerUmlagerungsBelege
    '''     evoked when the Class MdeKommLagerUmlagerungsBelege is Initialized
    ''' </summary>
    ''' <returns>true on success false on failure </returns>
    ''' <remarks>
    '''     Please use this method to initialize your Class MdeKommLagerUmlagerungsBelege
    ''' </remarks>
    Public Function Initialize(man As Mandant, connectionId As Integer, message As Message, errors As ApplicationStateInfo) As Boolean

        ' Null arguments throw before anything is stored; a Nothing errors argument is accepted
        ' because the Errors getter replaces it.
        If (man Is Nothing) Then Throw New ArgumentNullException("Mandant")
        If (message Is Nothing) Then Throw New ArgumentNullException("Message")

        Try
            _man = man
            _connID = connectionId
            ' Zero means no connection id was supplied, so the id of the Mandant's multi-user
            ' service is used; ConnID then scopes all work-table rows of this instance.
            If (_connID = 0) Then
                _connID = _man.MultiUserServiceMain.ConnectionId
            End If

            _message = message
            _errors = errors

            Return True

        Catch ex As Exception
            ' The exception is handed to Tools.LogError and the function ends without a Return
            ' statement, so it yields the default False.
            Call Tools.LogError(ex, Me.Errors)

        End Try
    End Function

    Public Function Validate() As Boolean

        Try
            ' Clearing first makes the error count checked at the end reflect only this validation
            ' run.
            Errors.Clear()

            Dim sbWhere As New Text.StringBuilder
            ' Each area needs at least one ELBELORLagerorte row of this Mandant with that
            ' USER_MdeKomBereich; the area value enters the filter text through
            ' SqlStrings.ToSqlString.
            sbWhere.AppendFormat("Mandant = {0} AND USER_MdeKomBereich = {1}", _man.Id, SqlStrings.ToSqlString(_quellbereich))
            If Not _man.MainDevice.GenericConnection.Lookup.RowExists("Lagerkennung", "ELBELORLagerorte", sbWhere.ToString) Then
                Errors.AppendError(5405, String.Format(My.Resources.KeineLagerFuerKommissionierbereichX0konfiguriert, _quellbereich))
            End If
            sbWhere = New Text.StringBuilder
            sbWhere.AppendFormat("Mandant = {0} AND USER_MdeKomBereich = {1}", _man.Id, SqlStrings.ToSqlString(_zielbereich))
            If Not _man.MainDevice.GenericConnection.Lookup.RowExists("Lagerkennung", "ELBELORLagerorte", sbWhere.ToString) Then
                Errors.AppendError(5405, String.Format(My.Resources.KeineLagerFuerKommissionierbereichX0konfiguriert, _zielbereich))
            End If

            ' The empty checks run after the lookups, so an empty area can produce both a
            ' no-locations error and a value-not-allowed error.
            If Info.IsNullOrEmpty(_quellbereich) Then Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "Quellbereich"))
            If Info.IsNullOrEmpty(_zielbereich) Then Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "Zielbereich"))
            ' Source and target are compared ignoring case, so values that differ only in case
            ' count as the same area; two Nothing values also count as equal here.
            If String.Equals(_quellbereich, _zielbereich, StringComparison.InvariantCultureIgnoreCase) Then Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "Quellbereich / Zielbereich"))
            If Info.IsNullOrEmpty(_bedarfstermin) Then Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "Bedarfstermin"))

            If Info.IsNullOrEmpty(_mdeBelegart) Then
                Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "MDE-Belegart"))
            Else
                ' A failing lookup of the document type is swallowed, so an unknown code adds no
                ' error here; only a type that exists but is inactive is reported.
                Try
                    Dim oMdeBelegart = MdeBelegarten.MdeBelegArt(_man, _mdeBelegart)
                    If Not oMdeBelegart.Aktiv Then Errors.AppendError(5405, String.Format("MDE-Belegart '{0}' ist nicht aktiv!", _mdeBelegart))
                Catch

                End Try

            End If

            If Info.IsNullOrEmpty(_lagerbewegungsart) Then Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "Lagerbewegungsart"))

            ' True only when no error was appended; an exception goes to the Catch, and the
            ' function then returns the default False.
            Return Errors.NumberOfErrors = 0

        Catch ex As Exception
            Call Tools.LogError(ex, Errors)

        End Try
    End Function

    Public Sub Prepare()
        Try


        Catch ex As Exception
            Call Tools.LogError(ex, Errors)
        End Try

    End Sub

    ''' <summary>
    ''' Reports how many storage locations belong to the source area, using the count from
    ''' countLagerorte; unlike the other public methods, it passes exceptions on to the caller.
    ''' </summary>
    Public Function GetStatusText() As String
        Dim sbStatusText As String = String.Empty
        Dim lLagerortCount As Integer = 0

        Try
            lLagerortCount = countLagerorte(_quellbereich)
            sbStatusText = String.Format(My.Resources.X0LagerImX1, lLagerortCount, _quellbereich)
            Return sbStatusText
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs the whole process in a fixed order: clear the work tables, fill the demand rows, fill
    ''' the allocation rows, then create documents inside a transaction, with each step running only
    ''' if the previous one returned True. The work tables are filled before the transaction starts,
    ''' so their rows are not undone by the rollback; only document creation is.
    ''' </summary>
    Public Sub Execute()

        Dim lCountCreated As Integer = 0

        Dim blnCancel As Boolean = False
        ' Tracks whether a transaction is open, so the Finally rolls back only when neither commit
        ' nor rollback has already happened.
        Dim bInTrans As Boolean = False

        Try
            blnCancel = False
            Errors.Clear()

            mcolMdePos = New Dictionary(Of String, MdeBelegPosition)

            ' Removes rows left by an earlier run on this ConnID, so the calculation steps append
            ' to tables that are empty for this connection.
            Call clearTables()

            If Not blnCancel Then
                ' The due date and the EK switch only affect this first step; the second step
                ' works only from the rows the first one stored.
                If Not mbCalcUmlagerungsbedarf(_quellbereich, _zielbereich, _bedarfstermin, _mitDispoEinkauf) Then blnCancel = True
            End If

            If Not blnCancel Then
                If Not mbCalcUmlagerungsbedarfLager(_quellbereich, _zielbereich) Then blnCancel = True
            End If

            ' The transaction is opened even after an earlier step cancelled; in that case the
            ' check below rolls it back straight away.
            _man.MainDevice.GenericConnection.BeginTransaction()
            bInTrans = True

            lCountCreated = 0
            If Not blnCancel Then
                ' lCountCreated is passed ByRef and holds the number of documents created once the
                ' function returns.
                If Not mbCreateSollbelegeUmlagerung(lCountCreated) Then blnCancel = True
            End If

            ' Any error counted in Errors by this point causes a rollback, even if every step
            ' returned True.
            If blnCancel Or Errors.NumberOfErrors > 0 Then
                If bInTrans Then
                    _man.MainDevice.GenericConnection.RollbackTransaction()
                    bInTrans = False
                End If
                blnCancel = True
            End If

            If bInTrans Then
                _man.MainDevice.GenericConnection.CommitTransaction()
                bInTrans = False
            End If

            ' Only a committed run reaches the message box call, which receives the number of
            ' documents created.
            If blnCancel Then
                Exit Sub
            End If

            Message.DoMessageBox(250200560, lCountCreated)

        Catch ex As Exception
            Call Tools.LogError(ex, Errors)
        Finally
            ' Handles exceptions thrown between BeginTransaction and the commit: the Catch logs
            ' the exception first, then the open transaction is rolled back here.
            If bInTrans Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                bInTrans = False
            End If
        End Try
    End Sub

    Private Sub initializeObjects()
        _mdeSollBelege = New MDE.MdeBelege
    End Sub

    ''' <summary>
    ''' Returns the PlatzID of the first storage place whose three dimensions are all 0, among the
    ''' locations of the given area taken in USER_MdeKomPrio order. The parameter is named
    ''' QUELLBEREICH but is only a label: the caller passes the target area.
    ''' </summary>
    Private Function GetBasislagerplatzID(sBereich As String) As Integer
        Dim sbSql As Text.StringBuilder
        Dim oCmd As IGenericCommand = Nothing

        sbSql = New Text.StringBuilder
        sbSql.Append("SELECT TOP 1")
        sbSql.Append(" ELBELORLagerplaetze.PlatzID AS BasislagerplatzID")
        sbSql.Append(" , ELBELORLagerplaetze.Kurzbezeichnung AS BasislagerplatzKurzbezeichnung")

        sbSql.Append(" FROM ELBELORLagerplaetze WITH (ReadUncommitted)")
        sbSql.Append(" INNER JOIN ELBELORLagerorte WITH (ReadUncommitted)")
        sbSql.Append("     ON ELBELORLagerorte.Mandant = ELBELORLagerplaetze.Mandant AND ELBELORLagerorte.Lagerkennung = ELBELORLagerplaetze.Lagerkennung")
        sbSql.Append(" WHERE (ELBELORLagerplaetze.Mandant = @Mandant)")
        sbSql.Append(" AND (ELBELORLagerorte.USER_MdeKomBereich = @QUELLBEREICH)")
        sbSql.Append(" AND ELBELORLagerplaetze.Dimension1=0 AND ELBELORLagerplaetze.Dimension2=0 AND ELBELORLagerplaetze.Dimension3=0")
        sbSql.Append(" ORDER BY ELBELORLagerorte.USER_MdeKomPrio")

        oCmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)
        oCmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
        oCmd.AppendInParameter("QUELLBEREICH", GetType(String), sBereich)

        ' Using closes the reader on both the found and the not-found path.
        Using oRs As IGenericReader = oCmd.ExecuteReader()
            If oRs.Read() Then
                Return oRs.GetInt32("BasislagerplatzID")
            Else
                oRs.Close()
            End If
        End Using

        ' Returned when the area has no storage place with all three dimensions at 0.
        Return 0
    End Function

    ''' <summary>
    ''' Both DELETE statements run as one command and remove only this connection's rows, whatever
    ''' their Mandant.
    ''' </summary>
    Private Sub clearTables()

        Dim sbSql As Text.StringBuilder = Nothing
        Dim oCmd As IGenericCommand = Nothing

        sbSql = New Text.StringBuilder
        sbSql.Append(" DELETE FROM abaTmpMdeKommissionierlagerFuellenUmlagerungBedarf WHERE ConnID=@ConnID")
        sbSql.Append(Environment.NewLine)
        sbSql.Append(" DELETE FROM abaTmpMdeKommissionierlagerFuellenUmlagerungLager WHERE ConnID=@ConnID")

        oCmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)
        oCmd.AppendInParameter("ConnID", GetType(Short), ConnID)

        oCmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Turns the allocation rows into saved target documents: rows arrive sorted by BelegMatchcode
    ''' and ID, each matchcode gets one document, and each row becomes one position. A document is
    ''' saved at each matchcode change and once more after the loop. Returns False after a failed
    ''' creation, position setup or save, and after any exception, including a cancel from a
    ''' GARRITIX list.
    ''' </summary>
    Private Function mbCreateSollbelegeUmlagerung(ByRef lCountCreated As Integer) As Boolean

        Dim blnCancel As Boolean
        Dim sLagerortMatchcode As String
        Dim sbHelp As Text.StringBuilder
        Dim sSQL As String, sCaption As String
        Dim oRs As IGenericRecordset = Nothing
        Dim oMdeBeleg As MDE.MdeBeleg = Nothing
        Dim oMdePos As MDE.MdeBelegPosition = Nothing
        Dim oMdePosRef As MDE.MdePositionReferenz = Nothing
        Dim sStandort As String

        Try
            ' Sollbelege erzeugen
            blnCancel = False

            ' Starts empty, so the first row normally counts as a group break; a first row with an
            ' empty matchcode causes no break, but a document is still created because none exists
            ' yet.
            sLagerortMatchcode = ""
            sCaption = My.Resources.SollbelegeWerdenErstellt

            sbHelp = New Text.StringBuilder
            sbHelp.AppendFormat("ConnID={0} AND Mandant={1}", ConnID, _man.Id)

            ' ConnID and Mandant are numbers formatted straight into the filter, so only this
            ' connection's rows of this Mandant are read.
            sSQL = "SELECT * FROM abaTmpMdeKommissionierlagerFuellenUmlagerungLager WHERE " & sbHelp.ToString
            sSQL &= " ORDER BY Belegmatchcode, ID"

            oRs = _man.MainDevice.GenericConnection.OpenRecordset(sSQL, False)
            ' The move to the last row and back happens before RecordCount is read for the meter;
            ' an empty result skips both moves.
            If Not oRs.BOF And Not oRs.EOF Then
                oRs.MoveLast()
                oRs.MoveFirst()
            End If

            RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(
                                    My.Resources.SollbelegeWerdenErstellt, oRs.RecordCount))

            While Not oRs.EOF

                If blnCancel Then
                    Errors.AppendWarning(5405, My.Resources.ErrorCanceledByUser)
                    Exit While
                End If

                ' This is a group break. Rows are read ordered by Belegmatchcode, so every
                ' matchcode yields exactly one document. Dropping that ORDER BY would split one
                ' matchcode over several documents. The previous document is finished here:
                ' before-save GARRITIX, Save, then after-save GARRITIX.
                If Not oRs.GetString("BelegMatchcode") = sLagerortMatchcode Then
                    If (oMdeBeleg IsNot Nothing) Then

                        ' Runs the before-save list on the finished document; a cancel from the
                        ' list becomes an exception, which the Catch logs before the function
                        ' returns False.
                        Dim _context = New GarritixContextMdeKommLager(oMdeBeleg, Errors)
                        Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeKommLagerUmlagerungBeforeSave), _context)
                        If _context.Cancel Then
                            Throw New OfficeLineException(String.Format("Abbruch aus CommonMethod: {0}", _context.Errors.GetDescriptionSummary))
                        End If

                        ' Beleg speichern
                        If Not oMdeBeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False) Then
                            blnCancel = True
                            Errors.AppendError(5405, oMdeBeleg.Errors.GetDescriptionSummary)
                            ' The failed document is disposed here and set to Nothing so the
                            ' Finally does not dispose it again; blnCancel then also skips the
                            ' final save after the loop.
                            oMdeBeleg.Dispose()
                            oMdeBeleg = Nothing
                            Exit While
                        End If

                        ' Beleg after Save
                        _context = New GarritixContextMdeKommLager(oMdeBeleg, Errors)
                        Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeKommLagerUmlagerungAfterSave), _context)
                        If _context.Cancel Then
                            Throw New OfficeLineException(String.Format("Abbruch aus CommonMethod: {0}", _context.Errors.GetDescriptionSummary))
                        End If

                        oMdeBeleg.Dispose()
                        oMdeBeleg = Nothing
                    End If

                    ' The new matchcode is stored only after the previous document is finished, so
                    ' it goes into the header of the next document.
                    sLagerortMatchcode = oRs.GetString("BelegMatchcode")
                End If

                ' Beleg erzeugen
                If (oMdeBeleg Is Nothing) Then
                    ' A new document starts with the first row and after each group break, using
                    ' the document type and movement type set on this instance.
                    oMdeBeleg = MdeKommLagerFuellen.CreateNewSollbeleg(_man, Me.MdeBelegart, Lagerbewegungsart)
                    If (oMdeBeleg Is Nothing) Then
                        blnCancel = True
                        Errors.AppendError(5405, My.Resources.SollbelegErstellenFehlgeschlagen)
                        Exit While
                    End If

                    ' The header reference data is fixed for these documents: type VK, zero for
                    ' the source document id and address number, resource texts for the
                    ' descriptive fields, and today's date as delivery date.
                    oMdeBeleg.ReferenzTyp = "VK"
                    oMdeBeleg.ReferenzBelId = 0
                    oMdeBeleg.Referenznummer = My.Resources.Diverse
                    oMdeBeleg.ReferenzA0Empfaenger = My.Resources.Diverse
                    oMdeBeleg.ReferenzA1AdressNr = 0
                    oMdeBeleg.Versandart = My.Resources.Diverse
                    oMdeBeleg.Lieferbedingung = My.Resources.Diverse
                    oMdeBeleg.Liefertermin = System.DateTime.Today
                    oMdeBeleg.Matchcode = sLagerortMatchcode

                    ' Standort comes from the source place of the group's first row only; a blank
                    ' result leaves whatever CreateNewSollbeleg set.
                    sStandort = belnetor.Sage100.Integration.Lager.LagerData.GetStandort(_man, oRs.GetInt32("HerkunftslagerplatzID"))
                    If Not String.IsNullOrWhiteSpace(sStandort) Then
                        oMdeBeleg.Standort = sStandort
                    End If

                    ' Counted when the document is created, so a document whose save later fails
                    ' is still counted; Execute then rolls back and exits before the count is
                    ' shown.
                    lCountCreated += 1
                End If

                ' Position anlegen
                oMdePos = oMdeBeleg.addPosition()
                oMdePos.Initialize(_man)
                ' If the article or variant cannot be set, the whole run stops; the error text is
                ' taken from the document's Errors, not from the position.
                If Not oMdePos.InitArtikel(oRs.GetString("Artikelnummer"), oRs.GetInt32("AuspraegungID"), True) Then
                    blnCancel = True
                    Errors.AppendError(5405, oMdeBeleg.Errors.GetDescriptionSummary)
                    oMdePos = Nothing
                    Exit While
                End If
                MdeBelegConverterBase.SetArtikelBezeichnung(_man, oMdePos, oMdePos)

                ' MengeBasis and MengeLager are the quantities worked out in
                ' mAddUmlagerungsmengeLager; the position moves them from the source location's
                ' base place to the target area's base place.
                oMdePos.MengeBasis = oRs.GetDecimal("MengeBasis")
                oMdePos.Menge = oRs.GetDecimal("MengeLager")
                oMdePos.MengeArt = 3
                oMdePos.HerkunftsLPKennung = oRs.GetInt32("HerkunftslagerplatzID")
                oMdePos.LagerplatzID = oRs.GetInt32("ZiellagerplatzID")

                ' The position takes the header's delivery date, which is today.
                oMdePos.Liefertermin = oMdePos.Parent.Liefertermin
                ' Positionsreferenz anlegen
                If MdeBelegarten.MdeBelegartMitPositionsReferenzen(_man, oMdeBeleg.MdeBelegKennzeichen) Then
                    oMdePosRef = oMdePos.addMdePositionReferenz()
                    oMdePosRef.Referenznummer = ""
                    oMdePosRef.ReferenzTyp = oMdeBeleg.ReferenzTyp
                    oMdePosRef.ReferenzBelId = oMdeBeleg.ReferenzBelId
                    ' Takes the number of positions the document holds at this moment, so
                    ' successive positions of one document get rising values.
                    oMdePosRef.ReferenzBelPosId = oMdeBeleg.MdePositionen.Count
                    oMdePosRef.MengeBasis = oMdePosRef.Parent.MengeBasis
                    oMdePosRef.Menge = oMdePosRef.Parent.Menge

                    oMdePosRef.Liefertermin = oMdePosRef.Parent.Parent.Liefertermin
                    oMdePosRef = Nothing
                End If
                oMdePos = Nothing

                ' The meter advances only for rows that completed; a failed row leaves through
                ' Exit While before this point.
                oRs.MoveNext()
                RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
            End While

            oRs.Close()
            oRs = Nothing

            ' After the loop only the last document is still open; it is saved only when nothing
            ' cancelled and it has at least one position, again between the before-save and
            ' after-save lists.
            If Not blnCancel Then
                If oMdeBeleg IsNot Nothing Then
                    If oMdeBeleg.MdePositionen.Count > 0 Then
                        Dim _context = New GarritixContextMdeKommLager(oMdeBeleg, Errors)
                        Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeKommLagerUmlagerungBeforeSave), _context)
                        If _context.Cancel Then
                            Throw New OfficeLineException(String.Format("Abbruch aus CommonMethod: {0}", _context.Errors.GetDescriptionSummary))
                        End If

                        ' Belege speichern
                        If Not oMdeBeleg.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False) Then
                            blnCancel = True
                            Errors.AppendError(5405, oMdeBeleg.Errors.GetDescriptionSummary)
                        Else

                            _context = New GarritixContextMdeKommLager(oMdeBeleg, Errors)
                            Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeKommLagerUmlagerungAfterSave), _context)
                            If _context.Cancel Then
                                Throw New OfficeLineException(String.Format("Abbruch aus CommonMethod: {0}", _context.Errors.GetDescriptionSummary))
                            End If
                        End If
                    End If
                    ' Disposed whether or not the document had positions or saved successfully.
                    oMdeBeleg.Dispose()
                    oMdeBeleg = Nothing
                End If
            End If

            RaiseEvent MeterRemove(Me, New EventArgs())

            Return Not blnCancel

        Catch ex As Exception
            Call Tools.LogError(ex, Errors)
            Return False

        Finally
            ' Releases the recordset and any unsaved document when an exception or an early exit
            ' skipped the normal cleanup.
            If oRs IsNot Nothing Then
                oRs.Close()
                oRs = Nothing
            End If
            If oMdeBeleg IsNot Nothing Then
                oMdeBeleg.Dispose()
                oMdeBeleg = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts the ELBELORLagerorte rows of this Mandant whose USER_MdeKomBereich equals the given
    ''' area; the command serves only to produce the filter text passed to Lookup.RowCount.
    ''' </summary>
    Private Function countLagerorte(bereichsName As String) As Integer

        Dim sbWhere As Text.StringBuilder
        Dim oCmd As IGenericCommand

        sbWhere = New Text.StringBuilder
        sbWhere.Append("(Mandant = @Mandant) AND (USER_MdeKomBereich = @Quellbereich)")

        oCmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sbWhere.ToString)
        oCmd.AppendInParameter("Mandant", GetType(Short), _man.Id)
        oCmd.AppendInParameter("Quellbereich", GetType(String), bereichsName)

        Return _man.MainDevice.GenericConnection.Lookup.RowCount("ELBELORLagerorte", oCmd.DynamicSql)

    End Function

    ''' <summary>
    ''' Fills the demand work table by running the demand query and handing each result row to
    ''' mAddUmlagerungsmenge. An empty result adds a warning and still returns True, so Execute
    ''' moves on; the next step then finds no demand rows and stops in the same way.
    ''' </summary>
    Private Function mbCalcUmlagerungsbedarf(sQuellbereich As String, sZielbereich As String, dtDispotermin As Date, bMitDispoEinkauf As Boolean) As Boolean

        Dim blnCancel As Boolean = False
        Dim lCount As Integer
        Dim sSQL As String, sHelp As String, sCaption As String
        Dim sbHelp As Text.StringBuilder
        Dim oRsBestand As IGenericRecordset = Nothing, oRs2 As IGenericRecordset = Nothing

        Try
            sSQL = msGetRecordsourceUmlagerungsBedarf(sQuellbereich, sZielbereich, dtDispotermin, bMitDispoEinkauf)

            sHelp = My.Resources.UmzulagernderBestandWirdErmittelt
            RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(
                                    My.Resources.UmzulagernderBestandWirdErmittelt))

            oRs2 = _man.MainDevice.GenericConnection.OpenRecordset(sSQL, False)
            If Not oRs2.BOF And Not oRs2.EOF Then
                oRs2.MoveLast()
                oRs2.MoveFirst()
                lCount = oRs2.RecordCount
            Else
                RaiseEvent StatusReset(Me, New EventArgs)
                oRs2.Close()
                oRs2 = Nothing
                Errors.AppendWarning(5405, My.Resources.KeineUmzulagerndenBestaendeVorhanden)
                Return True
            End If

            RaiseEvent StatusReset(Me, New EventArgs)

            sbHelp = New Text.StringBuilder
            sbHelp.AppendFormat("ConnID={0} AND Mandant={1}", ConnID, _man.Id)

            ' This recordset is opened only to append rows; after clearTables it holds no rows for
            ' this connection.
            sSQL = "SELECT * FROM abaTmpMdeKommissionierlagerFuellenUmlagerungBedarf WHERE " & sbHelp.ToString

            oRsBestand = _man.MainDevice.GenericConnection.OpenRecordset(sSQL, False)

            RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(
                                    My.Resources.UmzulagernderBestandWirdErmittelt, lCount))

            While Not oRs2.EOF
                If blnCancel Then
                    Errors.AppendWarning(5405, My.Resources.ErrorCanceledByUser)
                    Exit While
                End If
                ' An exception from one row, such as an article helper error, leaves the loop for
                ' the Catch, so later rows are not processed and the method returns False.
                Call mAddUmlagerungsmenge(oRs2, oRsBestand)

                oRs2.MoveNext()
                RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
            End While

            oRs2.Close()
            oRs2 = Nothing

            oRsBestand.Close()
            oRsBestand = Nothing

            RaiseEvent MeterRemove(Me, New EventArgs)

            Return Not blnCancel
        Catch ex As Exception
            Call Tools.LogError(ex, Errors)
            Return False
        Finally
            If oRs2 IsNot Nothing Then
                oRs2.Close()
                oRs2 = Nothing
            End If
            If oRsBestand IsNot Nothing Then
                oRsBestand.Close()
                oRsBestand = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Appends one demand row per article and variant, copying the three quantity sums from the
    ''' query row and the unit data from ArtikelHelperOL. Rows with an empty article number are
    ''' skipped, and so are articles that the helper reports as not stock-managed.
    ''' </summary>
    Private Sub mAddUmlagerungsmenge(rs As IGenericRecordset, rsBestand As IGenericRecordset)

        Dim oArtHelper As ArtikelHelperOL = Nothing

        If Not rs.GetString("Artikelnummer") = "" Then
            oArtHelper = New ArtikelHelperOL(_man, rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"), Nothing)
            If oArtHelper.Errors.NumberOfErrors > 0 Then
                ' An article that the helper cannot load stops the whole demand step through the
                ' caller's Catch.
                Throw New OfficeLineException(oArtHelper.Errors.GetDescriptionSummary)
            End If

        End If

        If oArtHelper Is Nothing Then Exit Sub


        ' The query already keeps only stock-managed articles; this check relies on the helper's
        ' own reading of the same article.
        If oArtHelper.Lagerfuehrung Then

            rsBestand.AddNew()
            With rsBestand
                !ConnID = ConnID
                !Mandant = _man.Id
                !Artikelnummer = rs.GetString("Artikelnummer")
                !AuspraegungID = rs.GetInt32("AuspraegungID")

                !UmrechnungsFaktorLME = oArtHelper.UmrechnungsfaktorLME
                !Basismengeneinheit = oArtHelper.Basismengeneinheit
                !Lagermengeneinheit = oArtHelper.Lagermengeneinheit
                !DezimalstellenBasis = oArtHelper.DezimalstellenBasis
                !DezimalstellenLager = oArtHelper.DezimalstellenLager

                !SumDispoMenge = rs.GetDecimal("SumDispoMenge")
                !SumBestandQuellbereichBME = rs.GetDecimal("SumBestandQuellbereichBME")
                !SumBestandZielbereichBME = rs.GetDecimal("SumBestandZielbereichBME")

                .Update()
            End With
        End If

        oArtHelper = Nothing
    End Sub

    ''' <summary>
    ''' Reads every demand row of this connection and passes each one to mAddUmlagerungsmengeLager,
    ''' which appends allocation rows to the second work table. If there are no demand rows, it adds
    ''' a warning and returns True, like the previous step.
    ''' </summary>
    Private Function mbCalcUmlagerungsbedarfLager(sQuellbereich As String, sZielbereich As String) As Boolean

        Dim blnCancel As Boolean = False
        Dim lCount As Integer
        Dim sbHelp As Text.StringBuilder
        Dim sSQL As String, sHelp As String, sCaption As String
        Dim oRsBestand As IGenericRecordset, oRs2 As IGenericRecordset

        Try
            sbHelp = New Text.StringBuilder
            sbHelp.AppendFormat("ConnID={0} AND Mandant={1}", ConnID, _man.Id)

            sSQL = "SELECT * FROM abaTmpMdeKommissionierlagerFuellenUmlagerungBedarf WHERE " & sbHelp.ToString
            oRsBestand = _man.MainDevice.GenericConnection.OpenRecordset(sSQL, False)

            sHelp = My.Resources.UmzulagerndeMengenWerdenErmittelt
            RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(
                                    My.Resources.UmzulagerndeMengenWerdenErmittelt))

            If Not oRsBestand.BOF And Not oRsBestand.EOF Then
                oRsBestand.MoveLast()
                oRsBestand.MoveFirst()
                lCount = oRsBestand.RecordCount
            Else
                RaiseEvent StatusReset(Me, New EventArgs)
                oRsBestand.Close()
                oRsBestand = Nothing
                Errors.AppendWarning(5405, My.Resources.KeineUmzulagerndenBestaendeVorhanden)
                Return True
            End If

            RaiseEvent StatusReset(Me, New EventArgs)

            sbHelp = New Text.StringBuilder
            sbHelp.AppendFormat("ConnID={0} AND Mandant={1}", ConnID, _man.Id)
            sSQL = "SELECT * FROM abaTmpMdeKommissionierlagerFuellenUmlagerungLager WHERE " & sbHelp.ToString

            ' Opened once for the whole loop and passed down, so every article appends to the same
            ' recordset.
            oRs2 = _man.MainDevice.GenericConnection.OpenRecordset(sSQL, False)

            RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(
                                    My.Resources.UmzulagerndeMengenWerdenErmittelt, lCount))

            While Not oRsBestand.EOF
                If blnCancel Then
                    Errors.AppendWarning(5405, My.Resources.ErrorCanceledByUser)
                    Exit While
                End If
                ' Failures within one article are logged there and not rethrown, so the loop
                ' carries on with the next article.
                Call mAddUmlagerungsmengeLager(oRsBestand, oRs2, sQuellbereich, sZielbereich)
                oRsBestand.MoveNext()
                RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
            End While

            oRsBestand.Close()
            oRsBestand = Nothing

            oRs2.Close()
            oRs2 = Nothing

            RaiseEvent MeterRemove(Me, New EventArgs())

            Return Not blnCancel
        Catch ex As Exception
            Call Tools.LogError(ex, Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Spreads one article's missing quantity over the source area's locations, taken in the order
    ''' returned by msGetRecordsourceUmlagerungsQuellBestand. It appends one allocation row for each
    ''' location used, and stops when the quantity is covered or the locations run out.
    ''' </summary>
    Private Sub mAddUmlagerungsmengeLager(rs As IGenericRecordset, rsLager As IGenericRecordset, sQuellbereich As String, sZielbereich As String)

        Dim dQty As Decimal, dBestandMenge As Decimal, dBestandLagerMenge As Decimal
        Dim sSQL As String
        Dim rsBestand As IGenericRecordset = Nothing

        Try
            ' The quantity needed is the negated disposition sum minus the stock already in the
            ' target area, in base units. Example: a SumDispoMenge of -120 and a target stock of
            ' 30 give 120 - 30 = 90 to move.
            dQty = ((-1 * rs.GetDecimal("SumDispoMenge")) - rs.GetDecimal("SumBestandZielbereichBME"))
            sSQL = msGetRecordsourceUmlagerungsQuellBestand(sQuellbereich, rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"))
            rsBestand = _man.MainDevice.GenericConnection.OpenRecordset(sSQL)

            ' Continuing the example with locations holding 50 and 100: the first yields 50 and
            ' leaves 40, the second yields 40 and leaves 0, which ends the loop; any quantity left
            ' when the locations run out produces no row.
            While Not rsBestand.EOF And dQty > 0
                dBestandMenge = 0
                dBestandLagerMenge = 0
                ' A location with zero or negative stock adds nothing: dBestandMenge stays 0 and
                ' no row is written.
                If rsBestand.GetDecimal("SumBestandBME") > 0 Then
                    If rsBestand.GetDecimal("SumBestandBME") >= dQty Then
                        dBestandMenge = dQty
                    Else
                        dBestandMenge = rsBestand.GetDecimal("SumBestandBME")
                    End If

                    ' MengeLager comes from ArtikelMengen.Transform applied to the base quantity
                    ' with the article's UmrechnungsFaktorLME and its DezimalstellenLager.
                    dBestandLagerMenge = ArtikelMengen.Transform(dBestandMenge, rs.GetDecimal("UmrechnungsFaktorLME"), False, rs.GetInt16("DezimalstellenLager"), 0)
                End If

                If dBestandMenge > 0 Then
                    rsLager.AddNew()
                    rsLager("ConnID") = ConnID
                    rsLager("Mandant") = _man.Id
                    rsLager("Artikelnummer") = rs.GetString("Artikelnummer")
                    rsLager("AuspraegungID") = rs.GetInt32("AuspraegungID")

                    rsLager("UmrechnungsFaktorLME") = rs.GetDecimal("UmrechnungsFaktorLME")
                    rsLager("Basismengeneinheit") = rs.GetString("Basismengeneinheit")
                    rsLager("Lagermengeneinheit") = rs.GetString("Lagermengeneinheit")
                    rsLager("DezimalstellenBasis") = rs.GetInt16("DezimalstellenBasis")
                    rsLager("DezimalstellenLager") = rs.GetInt16("DezimalstellenLager")

                    rsLager("MengeBasis") = dBestandMenge
                    rsLager("MengeLager") = dBestandLagerMenge
                    ' This value becomes the grouping key in mbCreateSollbelegeUmlagerung, so each
                    ' source location gets its own document; with grouping by Bezeichnung,
                    ' locations that share a description also share a document.
                    If MdeBelegmatchcodeArt = 0 Then
                        rsLager("BelegMatchcode") = rsBestand.GetString("LagerKennung")
                    Else
                        rsLager("BelegMatchcode") = rsBestand.GetString("LagerBezeichnung")
                    End If

                    ' The source is the location's zero-dimension place from the stock query; the
                    ' target is looked up again for every row, yet it is the same place for all
                    ' rows of one run.
                    rsLager("HerkunftslagerplatzID") = rsBestand.GetInt32("Basislagerplatz")
                    rsLager("ZiellagerplatzID") = GetBasislagerplatzID(sZielbereich)

                    rsLager.Update()
                    dQty -= dBestandMenge
                End If

                rsBestand.MoveNext()
            End While

            rsBestand.Close()
            rsBestand = Nothing

        Catch ex As Exception
            ' The exception is handed to Tools.LogError with Errors and not rethrown; rows already
            ' appended for this article stay in the work table.
            Call Tools.LogError(ex, Errors)
            If rsBestand IsNot Nothing Then
                rsBestand.Close()
                rsBestand = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Builds the demand query: disposition rows up to the due date are summed per article and
    ''' variant, and correlated subqueries add total stock and the stock in the target and source
    ''' areas. The outer filter keeps an article only when the negated disposition sum exceeds the
    ''' target stock and the source area holds stock. Returns the command's DynamicSql text, which
    ''' OpenRecordset takes.
    ''' </summary>
    Private Function msGetRecordsourceUmlagerungsBedarf(sQuellbereich As String, sZielbereich As String, dtDispotermin As Date, bMitDispoEinkauf As Boolean) As String
        Dim sbSql As Text.StringBuilder
        Dim oCmd As IGenericCommand

        sbSql = New Text.StringBuilder
        sbSql.Append(" SELECT tmpBedarf.* FROM (")
        sbSql.Append(" SELECT")
        sbSql.Append(" ELBELORDispoArtikel.Mandant AS Mandant")
        sbSql.Append(" , ELBELORArtikel.Artikelgruppe")
        sbSql.Append(" , ELBELORDispoArtikel.Artikelnummer, ELBELORDispoArtikel.AuspraegungID")
        sbSql.Append(" , SUM(ELBELORDispoArtikel.Menge) AS SumDispoMenge")
        sbSql.Append(" , COUNT(ELBELORDispoArtikel.Type) AS AnzType")
        ' MinVerursacher labels the lowest type code among the grouped rows, while AnzType counts
        ' those rows.
        sbSql.Append(" , CASE MIN(ELBELORDispoArtikel.Type)")
        sbSql.Append("     WHEN 0 THEN 'VK'")
        sbSql.Append("     WHEN 1 THEN 'EK'")
        sbSql.Append("     WHEN 70 THEN 'FA-Bedarf'")
        sbSql.Append("     WHEN 80 THEN 'FA-Zugang'")
        sbSql.Append("     WHEN 90 THEN 'FF-Bedarf'")
        sbSql.Append("     ELSE '???'")
        sbSql.Append(" END As MinVerursacher")
        sbSql.Append(" , MAX(ELBELORDispoArtikel.Liefertermin) AS MaxLiefertermin")

        sbSql.Append(" , (SELECT SUM(ELBELORLagerplatzbestaende.Bestand)")
        sbSql.Append("     FROM ELBELORLagerplatzbestaende WITH (ReadUncommitted)")
        sbSql.Append("     INNER JOIN ELBELORLagerplaetze WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerplaetze.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplaetze.PlatzID = ELBELORLagerplatzbestaende.PlatzID")
        sbSql.Append("     INNER JOIN ELBELORLagerorte WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerorte.Mandant = ELBELORLagerplaetze.Mandant AND ELBELORLagerorte.Lagerkennung = ELBELORLagerplaetze.Lagerkennung")
        sbSql.Append("     INNER JOIN ELBELORArtikel WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORArtikel.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer")
        sbSql.Append("     INNER JOIN ELBELORArtikelgruppen WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORArtikelgruppen.Mandant = ELBELORArtikel.Mandant AND ELBELORArtikelgruppen.Artikelgruppe = ELBELORArtikel.Artikelgruppe")
        sbSql.Append("     WHERE ELBELORLagerplatzbestaende.Mandant = ELBELORDispoArtikel.Mandant And ELBELORLagerplatzbestaende.Artikelnummer = ELBELORDispoArtikel.Artikelnummer And ELBELORLagerplatzbestaende.AuspraegungID = ELBELORDispoArtikel.AuspraegungID")
        sbSql.Append("     ) AS SumBestandGesamtLME")

        ' The BME sums multiply stock by UmrechnungsFaktorLME and treat a missing or zero factor
        ' as 1. Example: a stock of 4 with factor 12 counts as 48, and with factor 0 it counts as
        ' 4.
        sbSql.Append(" , (SELECT SUM(ELBELORLagerplatzbestaende.Bestand *")
        sbSql.Append("         CASE (IsNull(ELBELORArtikel.UmrechnungsFaktorLME, 0))")
        sbSql.Append("         WHEN 0 THEN 1")
        sbSql.Append("         ELSE ELBELORArtikel.UmrechnungsFaktorLME")
        sbSql.Append("         END")
        sbSql.Append("     )")
        sbSql.Append("     FROM ELBELORLagerplatzbestaende WITH (ReadUncommitted)")
        sbSql.Append("     INNER JOIN ELBELORLagerplaetze WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerplaetze.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplaetze.PlatzID = ELBELORLagerplatzbestaende.PlatzID")
        sbSql.Append("     INNER JOIN ELBELORLagerorte WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerorte.Mandant = ELBELORLagerplaetze.Mandant AND ELBELORLagerorte.Lagerkennung = ELBELORLagerplaetze.Lagerkennung")
        sbSql.Append("     INNER JOIN ELBELORArtikel WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORArtikel.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer")
        sbSql.Append("     INNER JOIN ELBELORArtikelgruppen WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORArtikelgruppen.Mandant = ELBELORArtikel.Mandant AND ELBELORArtikelgruppen.Artikelgruppe = ELBELORArtikel.Artikelgruppe")
        sbSql.Append("     WHERE ELBELORLagerplatzbestaende.Mandant = ELBELORDispoArtikel.Mandant And ELBELORLagerplatzbestaende.Artikelnummer = ELBELORDispoArtikel.Artikelnummer And ELBELORLagerplatzbestaende.AuspraegungID = ELBELORDispoArtikel.AuspraegungID")
        sbSql.Append("     )")
        sbSql.Append("     AS SumBestandGesamtBME")

        ' The target sum is wrapped in ISNULL, so an article with no stock in the target area
        ' compares as 0 in the outer filter.
        sbSql.Append(" , ISNULL((SELECT SUM(ELBELORLagerplatzbestaende.Bestand * ")
        sbSql.Append("         CASE (IsNull(ELBELORArtikel.UmrechnungsFaktorLME, 0))")
        sbSql.Append("         WHEN 0 THEN 1")
        sbSql.Append("         ELSE ELBELORArtikel.UmrechnungsFaktorLME")
        sbSql.Append("         END")
        sbSql.Append("     )")
        sbSql.Append("     FROM ELBELORLagerplatzbestaende WITH (ReadUncommitted)")
        sbSql.Append("     INNER JOIN ELBELORLagerplaetze WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerplaetze.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplaetze.PlatzID = ELBELORLagerplatzbestaende.PlatzID")
        sbSql.Append("     INNER JOIN ELBELORLagerorte WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerorte.Mandant = ELBELORLagerplaetze.Mandant AND ELBELORLagerorte.Lagerkennung = ELBELORLagerplaetze.Lagerkennung")
        sbSql.Append("     INNER JOIN ELBELORArtikel WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORArtikel.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer")
        sbSql.Append("     INNER JOIN ELBELORArtikelgruppen WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORArtikelgruppen.Mandant = ELBELORArtikel.Mandant AND ELBELORArtikelgruppen.Artikelgruppe = ELBELORArtikel.Artikelgruppe")
        sbSql.Append("     WHERE ELBELORLagerplatzbestaende.Mandant = ELBELORDispoArtikel.Mandant And ELBELORLagerplatzbestaende.Artikelnummer = ELBELORDispoArtikel.Artikelnummer And ELBELORLagerplatzbestaende.AuspraegungID = ELBELORDispoArtikel.AuspraegungID")
        sbSql.Append("     AND ELBELORLagerorte.USER_MdeKomBereich = @ZIELBEREICH")
        sbSql.Append(" ), 0) AS SumBestandZielbereichBME")

        ' The source sum has no ISNULL: with no source stock it is NULL, and the outer
        ' greater-than-zero test then drops the article.
        sbSql.Append(" , (SELECT SUM(ELBELORLagerplatzbestaende.Bestand *")
        sbSql.Append("         CASE (IsNull(ELBELORArtikel.UmrechnungsFaktorLME, 0))")
        sbSql.Append("         WHEN 0 THEN 1")
        sbSql.Append("         ELSE ELBELORArtikel.UmrechnungsFaktorLME")
        sbSql.Append("         END")
        sbSql.Append("     )")
        sbSql.Append("     FROM ELBELORLagerplatzbestaende WITH (ReadUncommitted)")
        sbSql.Append("     INNER JOIN ELBELORLagerplaetze WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerplaetze.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplaetze.PlatzID = ELBELORLagerplatzbestaende.PlatzID")
        sbSql.Append("     INNER JOIN ELBELORLagerorte WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerorte.Mandant = ELBELORLagerplaetze.Mandant AND ELBELORLagerorte.Lagerkennung = ELBELORLagerplaetze.Lagerkennung")
        sbSql.Append("     INNER JOIN ELBELORArtikel WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORArtikel.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer")
        sbSql.Append("     INNER JOIN ELBELORArtikelgruppen WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORArtikelgruppen.Mandant = ELBELORArtikel.Mandant AND ELBELORArtikelgruppen.Artikelgruppe = ELBELORArtikel.Artikelgruppe")
        sbSql.Append("     WHERE ELBELORLagerplatzbestaende.Mandant = ELBELORDispoArtikel.Mandant And ELBELORLagerplatzbestaende.Artikelnummer = ELBELORDispoArtikel.Artikelnummer And ELBELORLagerplatzbestaende.AuspraegungID = ELBELORDispoArtikel.AuspraegungID")
        sbSql.Append("     AND ELBELORLagerorte.USER_MdeKomBereich = @QUELLBEREICH")
        sbSql.Append(" ) AS SumBestandQuellbereichBME")

        sbSql.Append(" FROM ELBELORDispoArtikel WITH (ReadUncommitted)")
        sbSql.Append(" INNER JOIN ELBELORArtikel WITH (ReadUncommitted)")
        sbSql.Append("     ON ELBELORArtikel.Mandant = ELBELORDispoArtikel.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORDispoArtikel.Artikelnummer")
        sbSql.Append(" INNER JOIN ELBELORArtikelgruppen WITH (ReadUncommitted)")
        sbSql.Append("     ON ELBELORArtikelgruppen.Mandant = ELBELORArtikel.Mandant AND ELBELORArtikelgruppen.Artikelgruppe = ELBELORArtikel.Artikelgruppe")
        sbSql.Append(" WHERE (ELBELORDispoArtikel.Mandant = @MANDANT)")

        ' The DISPOTERMIN parameter is appended below in every case, but the clause that uses it
        ' is added only for a valid date.
        If DateTimeHelper.IsValidDate(dtDispotermin) Then
            sbSql.Append(" AND (ELBELORDispoArtikel.Liefertermin <= @DISPOTERMIN)")
        End If
        ' Without MitDispoEinkauf, the type labelled EK is left out of the summed disposition
        ' rows.
        If bMitDispoEinkauf Then
            sbSql.Append(" AND (ELBELORDispoArtikel.Type IN (@DISPOTYP_VK, @DISPOTYP_EK, @DISPOTYP_FA_BEDARF, @DISPOTYP_FA_ZUGANG, @DISPOTYP_FF_BEDARF))")
        Else
            sbSql.Append(" AND (ELBELORDispoArtikel.Type IN (@DISPOTYP_VK, @DISPOTYP_FA_BEDARF, @DISPOTYP_FA_ZUGANG, @DISPOTYP_FF_BEDARF))")
        End If
        ' Only stock-managed articles, flagged -1 in ELBELORArtikel.Lagerfuehrung, are taken.
        sbSql.Append(" AND (ELBELORArtikel.Lagerfuehrung = -1)")
        sbSql.Append(" GROUP BY ELBELORDispoArtikel.Mandant")
        sbSql.Append(" , ELBELORArtikel.Artikelgruppe")
        sbSql.Append(" , ELBELORDispoArtikel.Artikelnummer, ELBELORDispoArtikel.AuspraegungID")
        sbSql.Append(" ) AS tmpBedarf")
        sbSql.Append(" WHERE (1 = 1)")
        ' Example: a SumDispoMenge of -80 with a target stock of 50 passes, since 80 > 50; with a
        ' target stock of 80 it does not.
        sbSql.Append(" AND ((tmpBedarf.SumDispoMenge * -1) > (tmpBedarf.SumBestandZielbereichBME))")
        sbSql.Append(" AND (tmpBedarf.SumBestandQuellbereichBME > 0)")

        sbSql.Append(" ORDER BY tmpBedarf.Mandant")
        sbSql.Append(" , tmpBedarf.Artikelgruppe")
        sbSql.Append(" , tmpBedarf.Artikelnummer, tmpBedarf.AuspraegungID")

        oCmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)

        oCmd.AppendInParameter("MANDANT", GetType(Short), _man.Id)
        oCmd.AppendInParameter("DISPOTERMIN", GetType(Date), dtDispotermin)

        oCmd.AppendInParameter("QUELLBEREICH", GetType(String), sQuellbereich)
        oCmd.AppendInParameter("ZIELBEREICH", GetType(String), sZielbereich)

        oCmd.AppendInParameter("DISPOTYP_VK", GetType(Short), CShort(0))
        oCmd.AppendInParameter("DISPOTYP_EK", GetType(Short), CShort(1))
        oCmd.AppendInParameter("DISPOTYP_FA_BEDARF", GetType(Short), CShort(70))
        oCmd.AppendInParameter("DISPOTYP_FA_ZUGANG", GetType(Short), CShort(80))
        oCmd.AppendInParameter("DISPOTYP_FF_BEDARF", GetType(Short), CShort(90))

        Return oCmd.DynamicSql
    End Function

    ''' <summary>
    ''' Builds the per-location stock query for one article and variant in the source area, grouped
    ''' by Lagerkennung. Its ORDER BY on USER_MdeKomPrio and then Lagerkennung sets the order in
    ''' which mAddUmlagerungsmengeLager draws stock from the locations.
    ''' </summary>
    Private Function msGetRecordsourceUmlagerungsQuellBestand(sQuellbereich As String, sArtikelnummer As String, lAuspraegungID As Integer) As String
        Dim sbSql As Text.StringBuilder
        Dim oCmd As IGenericCommand

        sbSql = New Text.StringBuilder
        sbSql.Append("SELECT tmpBestand.* FROM (")
        sbSql.Append("     SELECT")

        sbSql.Append("     ELBELORLagerplatzbestaende.Mandant AS Mandant")
        sbSql.Append("     , ELBELORLagerplatzbestaende.Lagerkennung")
        sbSql.Append("     , ELBELORLagerplatzbestaende.Artikelnummer AS Artikelnummer, ELBELORLagerplatzbestaende.AuspraegungID AS AuspraegungID")
        ' Bestand in LME und in BME (in der Basismengeneinheit)
        sbSql.Append("     , SUM(ELBELORLagerplatzbestaende.Bestand) AS SumBestandLME")
        ' All rows of a group belong to one article and share its factor; when that factor is
        ' missing or 0, MIN yields 0 and the raw sum is used, otherwise each stock row is
        ' multiplied by the factor.
        sbSql.Append("     , CASE MIN(ISNULL(ELBELORArtikel.UmrechnungsFaktorLME, 0))")
        sbSql.Append("         WHEN 0 THEN SUM(ELBELORLagerplatzbestaende.Bestand)")
        sbSql.Append("         ELSE SUM (ELBELORLagerplatzbestaende.Bestand * ELBELORArtikel.UmrechnungsFaktorLME)")
        sbSql.Append("     END AS SumBestandBME")

        ' These location columns are constant within a Lagerkennung group; MIN only makes them
        ' legal next to the GROUP BY.
        sbSql.Append("     , MIN(ELBELORLagerorte.Bezeichnung) As LagerBezeichnung")
        sbSql.Append("     , MIN(ELBELORLagerorte.USER_MdeKomBereich) AS USER_MdeKomBereich")
        sbSql.Append("     , MIN(ELBELORLagerorte.USER_MdeKomPrio) AS USER_MdeKomPrio")

        ' Basislagerplatz is a zero-dimension place of the location, picked with TOP 1 and no
        ' ORDER BY.
        sbSql.Append("     , (SELECT TOP 1(ELBELORLagerplaetzeTmp.PlatzID) FROM ELBELORLagerplaetze AS ELBELORLagerplaetzeTmp WITH (ReadUncommitted)")
        sbSql.Append("             WHERE ELBELORLagerplaetzeTmp.Mandant = ELBELORLagerplatzbestaende.Mandant And ELBELORLagerplaetzeTmp.LagerKennung = ELBELORLagerplatzbestaende.LagerKennung")
        sbSql.Append("             AND ELBELORLagerplaetzeTmp.Dimension1=0 AND ELBELORLagerplaetzeTmp.Dimension2=0 AND ELBELORLagerplaetzeTmp.Dimension3=0")
        sbSql.Append("     ) AS Basislagerplatz")

        sbSql.Append("     FROM ELBELORLagerplatzbestaende WITH (ReadUncommitted)")
        sbSql.Append("     INNER JOIN ELBELORLagerplaetze WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerplaetze.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplaetze.PlatzID = ELBELORLagerplatzbestaende.PlatzID")
        sbSql.Append("     INNER JOIN ELBELORLagerorte WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORLagerorte.Mandant = ELBELORLagerplaetze.Mandant AND ELBELORLagerorte.Lagerkennung = ELBELORLagerplaetze.Lagerkennung")
        sbSql.Append("     INNER JOIN ELBELORArtikel WITH (ReadUncommitted)")
        sbSql.Append("         ON ELBELORArtikel.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer")
        sbSql.Append("     WHERE (ELBELORLagerplaetze.Mandant = @MANDANT)")
        sbSql.Append("     AND (ELBELORLagerplatzbestaende.Artikelnummer = @ARTIKELNUMMER)")
        sbSql.Append("     AND (ELBELORLagerplatzbestaende.AuspraegungID = @AUSPRAEGUNGID)")
        sbSql.Append("     AND (ELBELORLagerorte.USER_MdeKomBereich = @QUELLBEREICH)")
        sbSql.Append("     GROUP BY ELBELORLagerplatzbestaende.Mandant")
        sbSql.Append("     , ELBELORLagerplatzbestaende.Lagerkennung")
        sbSql.Append("     , ELBELORLagerplatzbestaende.Artikelnummer, ELBELORLagerplatzbestaende.AuspraegungID")
        sbSql.Append(" )AS tmpBestand")
        sbSql.Append(" ORDER BY tmpBestand.Mandant")
        sbSql.Append(" , tmpBestand.Artikelnummer, tmpBestand.AuspraegungID")
        sbSql.Append(" , tmpBestand.USER_MdeKomPrio")
        sbSql.Append(" , tmpBestand.Lagerkennung")

        oCmd = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString)

        oCmd.AppendInParameter("MANDANT", GetType(Short), _man.Id)
        oCmd.AppendInParameter("QUELLBEREICH", GetType(String), sQuellbereich)
        oCmd.AppendInParameter("ARTIKELNUMMER", GetType(String), sArtikelnummer)
        oCmd.AppendInParameter("AUSPRAEGUNGID", GetType(Int32), lAuspraegungID)

        Return oCmd.DynamicSql
    End Function

    ''' <summary>
    ''' Resolves the code through MdeBelegarten, and any lookup exception counts as not found. If
    ''' the type is not found, the code, its description and the movement type are emptied. If it is
    ''' found, the type's Kennzeichen and Bezeichnung are stored and its StandardBelegartKennzeichen
    ''' becomes the movement type.
    ''' </summary>
    Private Sub setMdeBelegart(newValue As String)
        Dim oMdeBelegart As MdeBelegart = Nothing

        Try
            oMdeBelegart = MdeBelegarten.MdeBelegArt(_man, newValue)

        Catch

        End Try

        If oMdeBelegart Is Nothing Then
            _mdeBelegart = String.Empty
            _mdeBelegartBez = String.Empty

            setLagerbewegungsart(String.Empty)

        Else
            _mdeBelegart = oMdeBelegart.Kennzeichen
            _mdeBelegartBez = oMdeBelegart.Bezeichnung

            setLagerbewegungsart(oMdeBelegart.StandardBelegartKennzeichen)
        End If

    End Sub

    ''' <summary>
    ''' Checks the code by assigning it to a Lagerbewegungsart built for the application date, and
    ''' keeps the code and Bezeichnung that object reports back. A rejected code empties both fields
    ''' and raises OfficeLineException with the code and the original message.
    ''' </summary>
    Private Sub setLagerbewegungsart(newValue As String)
        Dim oLagerberwegungsart As Renlarex.OfficeLine.Wawi.LagerEngine.Lagerbewegungsart

        oLagerberwegungsart = New Renlarex.OfficeLine.Wawi.LagerEngine.Lagerbewegungsart(_man, BasicFunctions.AppDate)
        Try
            oLagerberwegungsart.Bewegungsart = newValue
            _lagerbewegungsart = oLagerberwegungsart.Bewegungsart
            _lagerbewegungsartBez = oLagerberwegungsart.Bezeichnung

        Catch ex As Exception
            _lagerbewegungsart = String.Empty
            _lagerbewegungsartBez = String.Empty
            Throw New OfficeLineException(String.Format("unbekannte Lagerbewegungsart '{0}' {1}", newValue, ex.Message))
        End Try

        oLagerberwegungsart = Nothing

    End Sub

#Region " IDisposable dispose support "

    ''' <summary>
    ''' Drops the references and clears the owned collections; exceptions while clearing are
    ''' swallowed. Clearing _errors also empties a collection the caller passed to Initialize.
    ''' </summary>
    Private Sub DisposeObjects()
        _man = Nothing
        _message = Nothing
        Try
            If _mdeSollBelege IsNot Nothing Then
                _mdeSollBelege.Clear()
                _mdeSollBelege = Nothing
            End If
            If (_errors IsNot Nothing) Then
                _errors.Clear()
                _errors = Nothing
            End If

            If (_mdeProtokoll IsNot Nothing) Then
                _mdeProtokoll.Clear()
                _mdeProtokoll = Nothing
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Managed cleanup runs only when this is called with True, as the public Dispose does.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If disposing Then
            DisposeObjects()
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region
End Class
