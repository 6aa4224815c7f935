' Records storage locations (Lagerplätze) for production orders from an MDE document and writes
' them in one database transaction. The location goes either onto the order header or into
' per-position location rows. Execute takes a class-wide semaphore, then runs the preparation step
' chosen by the mode read in Initialize; that step locks each referenced order and either queues
' SQL commands or marks in-memory FaLagerPos items as new, dirty or to be deleted. The shared
' FaLagerPosCollection merges rows read from abaPpsFaBelegePositionenLager with the changes from
' all MDE positions, so later positions see what earlier ones decided. save turns those items into
' DELETE and upsert commands, appends them after any queued header update and runs them in order,
' while the Finally block of Execute rolls back on failure, writes the protocol, releases the
' semaphores and updates the document status.
Imports System.Collections.ObjectModel
Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Integration.Tools
Public Class MdeBuildPpsLagerplatzFestlegen
    Inherits MdeBuildBaseCore
    Implements IDisposable

#Region " Private Klassen "

    ''' <summary>
    ''' One location row of an order position, identified by BelID, BelPosID and PlatzIndex; IstNeu
    ''' and IstZuloeschen tell save whether to upsert or delete it, and Dirty records a change made
    ''' through a property setter.
    ''' </summary>
    Private Class FaLagerPos

        ''' <summary>
        ''' Set to True only by a setter that receives a different value or through the Dirty
        ''' property; the constructor leaves it False, so rows read from the database start clean.
        ''' </summary>
        Private _dirty As Boolean = False
        ''' <summary>
        ''' Cached key built from the constructor arguments; the setters of BelID, BelPosID and
        ''' PlatzIndex change the values but do not rebuild this key.
        ''' </summary>
        Private _collectionKey As String
        Private _belID As Integer = 0
        Private _belPosID As Integer = 0
        Private _platzIndex As Integer = 0
        Private _platzID As Integer = 0
        Private _lagerplatzLeer As Boolean = False

        ''' <summary>
        ''' Set in prepareFaPositionenLagerplaetze for empty-location rows that are neither dirty
        ''' nor needed; save turns such an item into a DELETE and never upserts it.
        ''' </summary>
        Public IstZuloeschen As Boolean = False
        ''' <summary>
        ''' Marks an item created in this run rather than read from the database; save upserts an
        ''' item that is new or dirty.
        ''' </summary>
        Public IstNeu As Boolean = False

        Public Sub New(ByVal faBelID As Integer, ByVal faBelPosID As Integer, _
                       ByVal platzIndex As Integer, ByVal platzID As Integer, _
                       ByVal lagerplatzLeer As Boolean)

            _belID = faBelID
            _belPosID = faBelPosID
            _platzIndex = platzIndex
            _platzID = platzID
            _lagerplatzLeer = lagerplatzLeer
            _dirty = False
            _collectionKey = getKey(faBelID, faBelPosID, platzIndex)
        End Sub

        ''' <summary>
        ''' Refuses to produce a key while any key part is 0, so an incomplete item can never be
        ''' stored in a FaLagerPosCollection; an emptied key is rebuilt from the current values on
        ''' the next read.
        ''' </summary>
        Public Property CollectionKey() As String
            Get
                If Me._belID = 0 Then
                    Throw New OfficeLineException("BelID nicht festgelegt")
                End If
                If Me._belPosID = 0 Then
                    Throw New OfficeLineException("BelPosID nicht festgelegt")
                End If
                If Me._platzIndex = 0 Then
                    Throw New OfficeLineException("PlatzIndex nicht festgelegt")
                End If
                If String.IsNullOrEmpty(_collectionKey) Then
                    _collectionKey = getKey(Me._belID, Me._belPosID, Me._platzIndex)
                End If
                Return _collectionKey
            End Get
            Set(ByVal value As String)
                _collectionKey = value
            End Set
        End Property

        Public Property BelID() As Integer
            Get
                Return _belID
            End Get
            Set(ByVal value As Integer)
                ' Equals compares the boxed integer values, so assigning the value already held
                ' leaves Dirty untouched and causes no write in save; the other setters follow the
                ' same rule.
                If Not Equals(value, _belID) Then
                    _belID = value
                    _dirty = True
                End If
            End Set
        End Property

        Public Property BelPosID() As Integer
            Get
                Return _belPosID
            End Get
            Set(ByVal value As Integer)
                If Not Equals(value, _belPosID) Then
                    _belPosID = value
                    _dirty = True
                End If
            End Set
        End Property

        Public Property PlatzIndex() As Integer
            Get
                Return _platzIndex
            End Get
            Set(ByVal value As Integer)
                If Not Equals(value, _platzIndex) Then
                    _platzIndex = value
                    _dirty = True
                End If
            End Set
        End Property

        Public Property PlatzID() As Integer
            Get
                Return _platzID
            End Get
            Set(ByVal value As Integer)
                If Not Equals(value, _platzID) Then
                    _platzID = value
                    _dirty = True
                End If
            End Set
        End Property

        Public Property LagerplatzLeer() As Boolean
            Get
                Return _lagerplatzLeer
            End Get
            Set(ByVal value As Boolean)
                ' When prepareFaPositionenLagerplaetze clears this flag, the setter also marks the
                ' item dirty, which is what makes save write it.
                If Not Equals(value, _lagerplatzLeer) Then
                    _lagerplatzLeer = value
                    _dirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Writable so that newly created items can be forced dirty; save writes every item not
        ''' flagged for deletion that is new or dirty.
        ''' </summary>
        Public Property Dirty() As Boolean
            Get
                Return _dirty
            End Get
            Set(ByVal value As Boolean)
                _dirty = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Keyed by CollectionKey. Besides the shared working set it is used for short-lived filtered
    ''' views that hold the same FaLagerPos instances, so flags changed through a view also show up
    ''' in the shared collection.
    ''' </summary>
    Private Class FaLagerPosCollection
        Inherits KeyedCollection(Of String, FaLagerPos)

        Protected Overrides Function GetKeyForItem(ByVal item As FaLagerPos) As String
            Return item.CollectionKey
        End Function

        ''' <summary>
        ''' Checks the key parts first so a zero value fails with a specific message; a key that is
        ''' already present makes the KeyedCollection base throw an ArgumentException.
        ''' </summary>
        Public Overloads Sub Add(ByVal item As FaLagerPos)

            If item.BelID = 0 Then
                Throw New OfficeLineException("BelID nicht festgelegt")
            End If
            If item.BelPosID = 0 Then
                Throw New OfficeLineException("BelPosID nicht festgelegt")
            End If
            If item.PlatzIndex = 0 Then
                Throw New OfficeLineException("PlatzIndex nicht festgelegt")
            End If
            MyBase.Add(item)
        End Sub

        ''' <summary>
        ''' Creates a clean item (Dirty and IstNeu False) and returns it so the caller can set the
        ''' flags afterwards.
        ''' </summary>
        Public Overloads Function Add(ByVal faBelID As Integer, _
                            ByVal faBelPosID As Integer, _
                            ByVal platzIndex As Integer, _
                            ByVal platzID As Integer, _
                            ByVal lagerplatzLeer As Boolean) As FaLagerPos

            Dim item As New FaLagerPos(faBelID, faBelPosID, platzIndex, platzID, lagerplatzLeer)
            Me.Add(item)
            Return item
        End Function
    End Class

#End Region

#Region " Private Konstanten "
    ''' <summary>
    ''' Semaphore name for order locks; the key is the order's BelID, so each production order is
    ''' locked separately.
    ''' </summary>
    Private Const _semaNameFa As String = "Fertigungsauftrag"
    ''' <summary>
    ''' Used with the fixed key "-1", so this name gives one lock for the whole class and only one
    ''' run of this processing can hold it at a time.
    ''' </summary>
    Private Const _semaNameBuildClass As String = "MdeBuildPpsLagerplatzFestlegen"
    
#End Region

#Region " Private Variablen "
    ''' <summary>
    ''' Set in Initialize from the document type; with the default None, Execute does nothing beyond
    ''' the bookkeeping in its Finally block.
    ''' </summary>
    Private _ppsLagerplatzWirkung As MdeEnum.MdePpsLagerplatzFestlegenModes = MdeEnum.MdePpsLagerplatzFestlegenModes.MdePpsLagerplatzFestlegenNone
          
    ''' <summary>
    ''' Class-wide lock taken in Execute and released in disposeSema.
    ''' </summary>
    Private _semaBuild As Semaphore
    ''' <summary>
    ''' Order locks keyed by BelID, so each order is acquired at most once per run; disposeSema
    ''' releases them and sets the dictionary to Nothing.
    ''' </summary>
    Private _faSemaphoreList As IDictionary(Of Integer, Semaphore) = New Dictionary(Of Integer, Semaphore)
    ''' <summary>
    ''' Filled first by the header preparation and then by save; save executes them in insertion
    ''' order inside the transaction opened by Execute.
    ''' </summary>
    Private _commands As List(Of IGenericCommand) = New List(Of IGenericCommand)
    ''' <summary>
    ''' Shared working set of location rows for every order position touched in this run.
    ''' </summary>
    Private _faLagerPosCollection As New FaLagerPosCollection()
#End Region

#Region " Public Methoden "

    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                         ByVal belegjahr As Short, _
                                         ByVal mdeBeleg As MdeBeleg, _
                                         ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, _
                                         ByVal autoVerarbeiten As Boolean) As Boolean

        ' A missing error store is replaced before the base call, so the base class receives a
        ' non-null instance.
        If errors Is Nothing Then errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
        MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        Dim beleg As String = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue _
            ("Command", "abaMdeBelegarten", String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString( _
                                                          mdeBeleg.MdeBelegKennzeichen))))
        ' This mode decides in Execute whether the header location, the position locations or
        ' nothing is processed.
        _ppsLagerplatzWirkung = MdeBelegarten.MdeBelegArt(man, mdeBeleg.MdeBelegKennzeichen).PpsLagerplatzFestlegen

        Return True
    End Function

    ''' <summary>
    ''' Runs one MDE document through the chosen mode. Exceptions are logged into Errors rather than
    ''' rethrown, and the Finally block writes the protocol, releases the locks and sets the
    ''' document status on every path.
    ''' </summary>
    Public Overrides Sub Execute()
        Dim saveBelegRead As Boolean = False
        Dim autoSave As Boolean = False
        Try
            MdeBelegVorbereiten()
            ' DontWait returns at once instead of waiting; a failed lock is reported as error 5400
            ' naming the user who holds it.
            _semaBuild = Man.MultiUserServiceMain.AquireSemaphore(_semaNameBuildClass, "-1", SemaphoreLockMode.DontWait)
            If _semaBuild.Failed Then
                Throw New OfficeLineException(5400, _
                                              String.Format("Die MDE-Verarbeitung '{0}' ist durch Benutzer '{1}' gesperrt.", _
                                              Me.GetType().Name(), _semaBuild.LockUser))
            End If
            ' Exit Sub still runs the Finally block; saveBelegRead is still False there, so the
            ' status is updated with False.
            If _ppsLagerplatzWirkung = MdeEnum.MdePpsLagerplatzFestlegenModes.MdePpsLagerplatzFestlegenNone Then
                Exit Sub
            End If
            ' Only the target-location mode works on the order header; every other mode except
            ' None takes the per-position path.
            If _ppsLagerplatzWirkung = MdeEnum.MdePpsLagerplatzFestlegenModes.MdePpsZielLagerplatzFestlegen Then
                prepareFaBelegLagerplatz()
            Else
                prepareFaPositionenLagerplaetze()
            End If
            ' The transaction starts only after preparation, so reading and locking happen outside
            ' it; autoSave marks it as open until commit, and the Finally block rolls back while
            ' the flag is still set.
            Man.MainDevice.GenericConnection.BeginTransaction()
            autoSave = True
            save()

            If autoSave Then
                Man.MainDevice.GenericConnection.CommitTransaction()
                autoSave = False
            End If
            ' saveBelegRead stays False on any exception, because the
            ' Catch skips this line and a pending rollback resets it.
            saveBelegRead = If(AutoVerarbeiten, (Errors.NumberOfWarnings = 0) And (Errors.NumberOfErrors = 0), Errors.NumberOfErrors = 0)
        Catch ex As Exception
            LogError(ex, Errors)
        Finally
            If autoSave Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                autoSave = False
                saveBelegRead = False
            End If
            ' Runs after the transaction has been committed or rolled back, so the protocol entry
            ' with the error summary is written in both cases.
            MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, 0, 0, 0, MdeBeleg.Belegdatum, 0, 0, Errors.GetDescriptionSummary())
            disposeSema()
            Me.MdeProtokoll.Save()

            ' Kopie der Fehler in Fehlerspeicher des Beleges
            If Errors.Count > 0 AndAlso Not Object.ReferenceEquals(Errors, MdeBeleg.Errors) Then
                Errors.CopyTo(MdeBeleg.Errors)
                MdeBeleg.SaveFehler(True, True)
            End If

            ' saveBelegRead is True only after a commit with no errors, and with AutoVerarbeiten
            ' also no warnings.
            UpdateBelegStatus(saveBelegRead, 0, "")
            SaveBelegStatus()
        End Try
    End Sub

#End Region

#Region " Private Methoden "

#Region " Semaphore "

    ''' <summary>
    ''' Locks one production order for this run. A second call for the same BelID returns at once.
    ''' Otherwise it makes up to 10 attempts, sleeping 100 ms before each retry but not before the
    ''' first, so a held lock costs about 900 ms before the error. Each acquired semaphore is stored
    ''' for release in disposeSema.
    ''' </summary>
    Private Function lockFaBeleg(ByVal belID As Integer) As Boolean
        If belID = 0 Then
            Throw New ArgumentNullException("belId")
        End If

        Dim sema As Semaphore = Nothing
        Dim i As Integer = 0
        Const MaxRetries As Integer = 10

        If _faSemaphoreList.ContainsKey(belID) Then
            Return True
        End If

        Do
            i += 1
            If sema IsNot Nothing Then
                System.Threading.Thread.Sleep(100)
            End If
            sema = Man.MultiUserServiceMain.AquireSemaphore(_semaNameFa, belID.ToString(), SemaphoreLockMode.DontWait)
        Loop While sema.Failed And (i < MaxRetries)

        ' Reached after the tenth failed attempt; the lock holder is reported as error 5400.
        If sema.Failed Then
            Throw New OfficeLineException(5400, String.Format(My.Resources.Resources.ErrBelegGespert, sema.LockUser))
        End If
        _faSemaphoreList.Add(belID, sema)

        Return True
    End Function
#End Region

#Region " Vorbereitung der Lagerplätze "

    ''' <summary>
    ''' Header mode: sets PlatzID of the order in ELBELORPpsFaBelege to the document's location. The
    ''' UPDATE is only queued in _commands and runs later in save inside the transaction; nothing is
    ''' queued when the stored location already matches.
    ''' </summary>
    Private Sub prepareFaBelegLagerplatz()
        Dim command As IGenericCommand
        Dim sql As New Text.StringBuilder
        Dim currentPlatzID As Integer = 0
        Dim lagerplatzID As Integer = 0
        Try
            ' FaBelID bestimmen
            If MdeBeleg.FaBelID = 0 AndAlso MdeBeleg.ReferenzBelId > 0 Then
                If Not String.Equals(MdeBeleg.ReferenzTyp, "FA") Then
                    Throw New OfficeLineException(String.Format("{0} ReferenzTyp ist kein Fertigungsauftrag.", MdeBeleg.Errors.ParentErrorPrefix))
                End If
                MdeBeleg.FaBelID = MdeBeleg.ReferenzBelId
            End If
            ' Gibt es eine produktionsauftragsNr?
            If MdeBeleg.FaBelID <= 0 Then
                Throw New OfficeLineException(String.Format("{0} FaBelID und/oder ReferenzBelId ist leer.", MdeBeleg.Errors.ParentErrorPrefix))
            End If
            ' FA sperren
            lockFaBeleg(MdeBeleg.FaBelID)

            OnMeterInit(New Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs("Fertigungsauftrag wird vorbereitet", 1))

            lagerplatzID = MdeBeleg.LagerplatzID
            If lagerplatzID <= 0 Then
                Throw New OfficeLineException(String.Format("{0} Lagerplatz ist leer.", MdeBeleg.Errors.ParentErrorPrefix))
            End If

            ' The parameters are bound to a command only to produce its DynamicSql text, which is
            ' then passed as the filter string of the lookup; this command is never executed.
            sql.Append("Mandant = @Mandant AND BelID = @BelID")
            command = Man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
            command.AppendInParameter("Mandant", GetType(Short), Man.Id)
            command.AppendInParameter("BelID", GetType(Integer), MdeBeleg.FaBelID)
            sql.Clear()
            sql.Append(command.DynamicSql)

            currentPlatzID = Man.MainDevice.GenericConnection.Lookup.GetInt32("PlatzID", "ELBELORPpsFaBelege", sql.ToString)

            ' Example: stored PlatzID 5 and document location 5 leave _commands empty, so save
            ' executes nothing in this mode.
            If Equals(currentPlatzID, lagerplatzID) Then
                Exit Sub
            End If

            ' Update ELBELORPpsFaBelege
            Dim sqlUpdate As New System.Text.StringBuilder
            sqlUpdate.Append("UPDATE ELBELORPpsFaBelege")
            sqlUpdate.Append(" SET PlatzID = @PlatzID")
            sqlUpdate.Append(" WHERE Mandant = @Mandant")
            sqlUpdate.Append(" AND BelID = @BelID")
            command = Man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlUpdate.ToString)
            command.AppendInParameter("Mandant", GetType(Short), Man.Id)
            command.AppendInParameter("BelID", GetType(Integer), MdeBeleg.FaBelID)
            command.AppendInParameter("PlatzID", GetType(Integer), lagerplatzID)
            ' Queued before save adds its own commands, so this UPDATE runs first.
            _commands.Add(command)
            OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs())
        Catch ex As Exception
            Throw
        Finally
            OnMeterRemove(New EventArgs)
        End Try
    End Sub

    ''' <summary>
    ''' Position mode: for each article position and each of its order references it merges the
    ''' stored location rows of that order position into _faLagerPosCollection. It then decides,
    ''' against the location of the MDE position, whether to add a row, reactivate an empty one or
    ''' flag surplus empty rows for deletion. Nothing is written here; save turns the flags into
    ''' commands.
    ''' </summary>
    Private Sub prepareFaPositionenLagerplaetze()
        Dim faBelID As Integer = 0
        Dim faBelPosID As Integer = 0
        Dim matchPlatzIndex As Integer = 0
        Dim matchPlatzID As Integer = 0
        Dim lagerplatzID As Integer = 0

        Dim faLagerItems As FaLagerPosCollection
        Dim faLagerItem As FaLagerPos
        Try
            'Art der Positionen bestimmen und verarbeiten
            With MdeBeleg.MdePositionen
                OnMeterInit(New Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs("Positionen werden vorbereitet...", _
                                                               .Count))
                ' Positions that are not articles also skip the meter update, because Continue For
                ' jumps straight to the next i.
                For i As Integer = 0 To .Count - 1
                    With .Item(i)
                        ' Nur Artikel
                        If .lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then
                            Continue For
                        End If
                        ' Positionsbezogen 
                        ' Muss hier geloopt werden
                        ' Inspaltencharge könnte mehrere FA-Pos enthalten
                        For Each faMdeRef In .MdePosReferenzen
                            With faMdeRef
                                faBelID = .ReferenzBelId
                                faBelPosID = .ReferenzBelPosId
                                lagerplatzID = MdeBeleg.MdePositionen(i).LagerplatzID
                                If Not String.Equals(.ReferenzTyp, "FA") Then
                                    Throw New OfficeLineException(String.Format("{0} ReferenzTyp ist kein Fertigungsauftrag.", MdeBeleg.MdePositionen(i).Errors.ParentErrorPrefix))
                                End If
                                If faBelID <= 0 Then
                                    Throw New OfficeLineException(String.Format("{0} ReferenzBelId ist leer.", MdeBeleg.MdePositionen(i).Errors.ParentErrorPrefix))
                                End If
                                If faBelPosID <= 0 Then
                                    Throw New OfficeLineException(String.Format("{0} ReferenzBelPosId ist leer.", MdeBeleg.MdePositionen(i).Errors.ParentErrorPrefix))
                                End If
                                If lagerplatzID <= 0 Then
                                    Throw New OfficeLineException(String.Format("{0} Lagerplatz ist leer.", MdeBeleg.MdePositionen(i).Errors.ParentErrorPrefix))
                                End If
                                ' FA sperren
                                lockFaBeleg(faBelID)

                                ' Lagerplätze vorbereiten
                                '  FaLagerPositionen aus DB lesen
                                faLagerItems = readLagerposItems(faBelID, faBelPosID)
                                ' nicht vorhandene FaLagerPositionen lösen
                                addNotExistingLagerposItems(faLagerItems)
                                ' Clearing the read collection does not remove the merged items
                                ' from _faLagerPosCollection, which holds its own references to
                                ' them.
                                faLagerItems.Clear()
                                faLagerItems = Nothing

                                ' Only rows not flagged for deletion count as live for the
                                ' decision below.
                                faLagerItems = filterLagerItems(_faLagerPosCollection, faBelID, faBelPosID, True)
                                ' Select Case True takes the first branch whose condition is True,
                                ' so the later branches can assume the earlier ones did not match.
                                Select Case True
                                    ' No live item exists yet for this order position.
                                    ' The next index also counts items marked for deletion, so
                                    ' without any item the new one gets PlatzIndex 1.
                                    Case faLagerItems.Count = 0
                                        ' Es gibt (noch) nichts zu dieser FA-Positionsmenge zu tun
                                        faLagerItem = _faLagerPosCollection.Add(faBelID, faBelPosID, getMaxPlatzIndex(_faLagerPosCollection, faBelID, faBelPosID) + 1, lagerplatzID, False)
                                        ' new item gets dirty
                                        faLagerItem.Dirty = True
                                        faLagerItem.IstNeu = True
                                        faLagerItem = Nothing
                                    ' Example: live rows PlatzIndex 1 on PlatzID 7 and PlatzIndex
                                    ' 2 on PlatzID 8, location 9: a new row with PlatzIndex 3 and
                                    ' PlatzID 9 is added.
                                    Case filterLagerItemsByPlatzID(faLagerItems, lagerplatzID, True).Count = 0
                                        'Es gibt zu der FA-Positionsmenge keine Lagerplätze von anderen ABU's
                                        faLagerItem = _faLagerPosCollection.Add(faBelID, faBelPosID, getMaxPlatzIndex(_faLagerPosCollection, faBelID, faBelPosID) + 1, lagerplatzID, False)
                                        ' new item gets dirty
                                        faLagerItem.Dirty = True
                                        faLagerItem.IstNeu = True
                                        faLagerItem = Nothing
                                    ' Exactly one live row already uses this location; it is kept,
                                    ' and if it is marked empty it is turned into a used row.
                                    Case filterLagerItemsByPlatzID(faLagerItems, lagerplatzID, True).Count = 1
                                        ' Es gibt bereits eine Leerpos. -> sicherstellen, dass sie nicht zur Löschung kommt
                                        With filterLagerItemsByPlatzID(faLagerItems, lagerplatzID, True)
                                            faLagerItem = .Item(0)
                                            With faLagerItem
                                                ' Bei existierender Position, welche eine Leerposition ist, sicherstellen, 
                                                ' dass sie nicht mehr als Leerposition definiert ist
                                                If .LagerplatzLeer Then
                                                    .LagerplatzLeer = False
                                                    .Dirty = True
                                                End If
                                            End With
                                            faLagerItem = Nothing
                                            .Clear()
                                        End With
                                    ' Two or more live rows use this location: the one with the
                                    ' lowest PlatzIndex stays in use, and each other empty row of
                                    ' them that is neither dirty nor already flagged is marked for
                                    ' deletion; rows that are not empty stay as they are.
                                    Case Else
                                        Dim lagerItemsByPlatz As FaLagerPosCollection = filterLagerItemsByPlatzID(faLagerItems, lagerplatzID, True)
                                        ' Example: rows PlatzIndex 2 and 4 on this location, both
                                        ' empty and clean: row 2 is reset to used and becomes
                                        ' dirty through the setter, row 4 is flagged for deletion.
                                        Dim faLagerItemZuSetzen As FaLagerPos = getItemWithMinPlatzIndex(lagerItemsByPlatz, True)
                                        If faLagerItemZuSetzen IsNot Nothing AndAlso faLagerItemZuSetzen.LagerplatzLeer Then
                                            faLagerItemZuSetzen.LagerplatzLeer = False
                                        End If
                                        For Each Item As FaLagerPos In lagerItemsByPlatz
                                            If Not Item.LagerplatzLeer Then
                                                Continue For
                                            End If
                                            If faLagerItemZuSetzen IsNot Nothing AndAlso Item.CollectionKey = faLagerItemZuSetzen.CollectionKey Then
                                                Continue For
                                            End If
                                            ' Dirty rows are spared because they were added or
                                            ' changed in this run.
                                            If Not Item.IstZuloeschen And Not Item.Dirty Then
                                                Item.IstZuloeschen = True
                                            End If
                                        Next
                                        faLagerItemZuSetzen = Nothing
                                        lagerItemsByPlatz.Clear()
                                        lagerItemsByPlatz = Nothing
                                End Select
                            End With
                        Next
                    End With
                    OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs())
                Next
            End With
        Catch ex As Exception
            Throw
        Finally
            OnMeterRemove(New EventArgs)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the shared collection into commands, appends them to those already queued and executes
    ''' all of them in order on the transaction opened by Execute. All DELETEs are queued before the
    ''' upserts. An exception from any command propagates to Execute, which rolls back.
    ''' </summary>
    Private Sub save()
        Dim command As IGenericCommand

        Try

            ' Werte zuweisen
            For Each faLagerItem As FaLagerPos In _faLagerPosCollection
                If faLagerItem.IstZuloeschen Then
                    command = DeleteLagerposCommand(Me.Man, faLagerItem)
                    _commands.Add(command)
                End If
            Next

            ' Only rows that are new or changed are written; unchanged rows read from the database
            ' produce no command.
            For Each faLagerItem As FaLagerPos In _faLagerPosCollection
                If Not faLagerItem.IstZuloeschen Then
                    If faLagerItem.IstNeu Or faLagerItem.Dirty Then
                        command = SaveLagerposCommand(Me.Man, faLagerItem)
                        _commands.Add(command)
                    End If
                End If
            Next

            OnMeterInit(New Renlarex.OfficeLine.Engine.TaskMeterInitEventArgs("Lagerplätze werden gespeichert...", _commands.Count))

            For Each command In _commands
                command.ExecuteNonQuery()
                OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)
            Next
        Catch ex As Exception
            Throw
        Finally
            OnMeterRemove(New EventArgs)
        End Try
    End Sub


    ''' <summary>
    ''' Returns a new collection of the items whose PlatzID matches, optionally without those
    ''' flagged for deletion; the items themselves are shared, not copied.
    ''' </summary>
    Private Function filterLagerItemsByPlatzID(ByVal lagerItems As FaLagerPosCollection, _
                                               ByVal platzID As Integer, _
                                               ByVal ignoreZuloeschendeItems As Boolean) _
                                               As FaLagerPosCollection

        Dim retVal As FaLagerPosCollection = New FaLagerPosCollection()
        For Each item In lagerItems
            If ignoreZuloeschendeItems AndAlso item.IstZuloeschen Then
                Continue For
            End If
            If item.PlatzID = platzID Then
                ' The Contains check keeps a repeated key from making Add throw.
                If Not retVal.Contains(item.CollectionKey) Then
                    retVal.Add(item)
                End If
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Same filter, but by order and order position.
    ''' </summary>
    Private Function filterLagerItems(ByVal lagerItems As FaLagerPosCollection, _
                                      ByVal faBelID As Integer, _
                                      ByVal faBelPosID As Integer, _
                                      ByVal ignoreZuloeschendeItems As Boolean) _
                                      As FaLagerPosCollection

        Dim retVal As FaLagerPosCollection = New FaLagerPosCollection()
        For Each item In lagerItems
            If ignoreZuloeschendeItems AndAlso item.IstZuloeschen Then
                Continue For
            End If
            If item.BelID = faBelID AndAlso item.BelPosID = faBelPosID Then
                If Not retVal.Contains(item.CollectionKey) Then
                    retVal.Add(item)
                End If
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Considers every item of the order position, including those flagged for deletion, and
    ''' returns 0 when there is none, so a first row gets PlatzIndex 1 and a deleted row's index is
    ''' not reused in the same run.
    ''' </summary>
    Private Function getMaxPlatzIndex(ByVal lagerItems As FaLagerPosCollection, _
                                      ByVal faBelID As Integer, _
                                      ByVal faBelPosID As Integer) As Integer

        Dim retVal As Integer = 0
        For Each item In lagerItems
            If item.BelID = faBelID AndAlso item.BelPosID = faBelPosID Then
                If item.PlatzIndex > retVal Then
                    retVal = item.PlatzIndex
                End If
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Returns the item with the lowest PlatzIndex, or Nothing when the collection is empty or
    ''' every item is skipped as flagged. The first qualifying item seeds the search and only a
    ''' strictly lower index replaces it, so on a tie the earlier item wins. Example: PlatzIndex 3,
    ''' 1, 2 returns the item with 1.
    ''' </summary>
    Private Function getItemWithMinPlatzIndex(ByVal lagerItems As FaLagerPosCollection, _
                                              ByVal ignoreZuloeschendeItems As Boolean) As FaLagerPos


        Dim retVal As FaLagerPos = Nothing

        If lagerItems.Count > 0 Then
            For Each item In lagerItems
                If ignoreZuloeschendeItems AndAlso item.IstZuloeschen Then
                    Continue For
                End If
                retVal = item
                Exit For
            Next
        Else
            Return Nothing
        End If
        If retVal Is Nothing Then
            Return Nothing
        End If

        For Each item In lagerItems
            If ignoreZuloeschendeItems AndAlso item.IstZuloeschen Then
                Continue For
            End If
            If item.PlatzIndex < retVal.PlatzIndex Then
                retVal = item
            End If
        Next

        Return retVal
    End Function

    ' Unbekannte FaLagerPositionen aufzählen
    ' -> ins gemeinsame _faLagerPosCollection kopieren 
    Private Sub addNotExistingLagerposItems(ByVal lagerItems As FaLagerPosCollection)
        ' Membership is decided by key alone; an item already present keeps its in-memory flags
        ' and values.
        For Each lagerpos In lagerItems
            If Not _faLagerPosCollection.Contains(lagerpos.CollectionKey) Then
                _faLagerPosCollection.Add(lagerpos)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Example: 12, 3 and 2 give "#12:3:2"; the separators keep triples such as 1, 23, 4 and 12, 3,
    ''' 4 apart.
    ''' </summary>
    Private Shared Function getKey(ByVal faBelID As Integer, ByVal faBelPosID As Integer, _
                            ByVal platzIndex As Integer) As String
        Return String.Format("#{0}:{1}:{2}", _
                             faBelID.ToString, faBelPosID.ToString, platzIndex.ToString)
    End Function

    ' Einlesen vorhandener FaLagerPositionen aus der DB
    Private Function readLagerposItems(ByVal faBelID As Integer, ByVal faBelPosID As Integer) As FaLagerPosCollection
        Dim command As IGenericCommand
        Dim sql As New System.Text.StringBuilder
        Dim retVal As New FaLagerPosCollection
        Try

            sql.Append("SELECT * FROM abaPpsFaBelegePositionenLager")
            sql.Append(" WHERE Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID")
            ' Rows come sorted by PlatzIndex; each becomes a clean item, and a row with a key part
            ' of 0 makes Add throw.
            sql.Append(" ORDER BY PlatzIndex")
            command = Man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
            command.AppendInParameter("Mandant", GetType(Short), Man.Id)
            command.AppendInParameter("BelID", GetType(Integer), faBelID)
            command.AppendInParameter("BelPosID", GetType(Integer), faBelPosID)
            Using reader As IGenericReader = command.ExecuteReader()
                While reader.Read()
                    retVal.Add(reader.GetInt32("BelID"), _
                               reader.GetInt32("BelPosID"), _
                               reader.GetInt32("PlatzIndex"), _
                               reader.GetInt32("PlatzID"), _
                               reader.GetDBBoolean("LagerplatzLeer"))
                End While
            End Using
            Return retVal
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region " Lagerpositionen - SQL-Commands "
    ''' <summary>
    ''' Deletes one row identified by Mandant and the full key; lagerposFillCommand also binds
    ''' PlatzID and LagerplatzLeer, which this statement does not use.
    ''' </summary>
    Private Shared Function DeleteLagerposCommand _
                (ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerPos As FaLagerPos _
                ) As IGenericCommand

        Dim command As IGenericCommand
        Dim sql As New System.Text.StringBuilder
        Dim where As String = "Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID AND PlatzIndex = @PlatzIndex"

        sql.Append("DELETE FROM abaPpsFaBelegePositionenLager")
        sql.AppendFormat(" WHERE {0}", where)

        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        lagerposFillCommand(man, lagerPos, command)
        Return command
    End Function

    ''' <summary>
    ''' Builds a T-SQL upsert: IF NOT EXISTS inserts the row, otherwise it updates only PlatzID and
    ''' LagerplatzLeer, since the key columns are fixed by the WHERE clause.
    ''' </summary>
    Private Shared Function SaveLagerposCommand _
                (ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lagerPos As FaLagerPos _
                ) As IGenericCommand

        Dim command As IGenericCommand
        Dim sql As New System.Text.StringBuilder
        Dim where As String = "Mandant = @Mandant AND BelID = @BelID AND BelPosID = @BelPosID AND PlatzIndex = @PlatzIndex"

        sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM abaPpsFaBelegePositionenLager WHERE {0})", where)
        sql.Append(" BEGIN ")

        'Insert
        sql.Append(" INSERT INTO abaPpsFaBelegePositionenLager  ( ")
        sql.Append(String.Format(lagerposSqlInsertCommandTemplate(), ""))
        sql.Append(") VALUES (")
        sql.Append(String.Format(lagerposSqlInsertCommandTemplate(), "@"))
        sql.Append(")")

        sql.Append(" END ")
        sql.Append(" ELSE ")
        sql.Append(" BEGIN ")

        'Update
        sql.AppendFormat(" UPDATE abaPpsFaBelegePositionenLager  SET ")
        sql.Append(lagerposSqlUpdateCommandText())
        sql.AppendFormat(" WHERE {0}", where)

        sql.Append(" END ")

        command = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        lagerposFillCommand(man, lagerPos, command)
        Return command
    End Function

    Private Shared Function lagerposSqlInsertCommandTemplate() As String
        Dim retVal As New System.Text.StringBuilder
        retVal.Append(" {0}Mandant")
        retVal.Append(", {0}BelID")
        retVal.Append(", {0}BelPosID")
        retVal.Append(", {0}PlatzIndex")
        retVal.Append(", {0}PlatzID")
        retVal.Append(", {0}LagerplatzLeer")
        Return retVal.ToString()
    End Function

    Private Shared Function lagerposSqlUpdateCommandText() As String
        Dim retVal As New System.Text.StringBuilder
        retVal.Append(" PlatzID = @PlatzID")
        retVal.Append(", LagerplatzLeer = @LagerplatzLeer")
        Return retVal.ToString()
    End Function

    ''' <summary>
    ''' Binds all six parameters by name, matching the names used in the DELETE and the upsert text.
    ''' </summary>
    Private Shared Sub lagerposFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                           ByVal lagerPos As FaLagerPos, _
                                           ByVal command As IGenericCommand)

        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("BelID", GetType(Integer), lagerPos.BelID)
        command.AppendInParameter("BelPosID", GetType(Integer), lagerPos.BelPosID)
        command.AppendInParameter("PlatzIndex", GetType(Integer), lagerPos.PlatzIndex)
        command.AppendInParameter("PlatzID", GetType(Integer), lagerPos.PlatzID)
        ' The flag is stored as a Short, -1 for True and 0 for False.
        command.AppendInParameter("LagerplatzLeer", GetType(Short), CShort(IIf(lagerPos.LagerplatzLeer, -1, 0)))
    End Sub
#End Region

#End Region

#End Region

#Region " IDisposable "

    ''' <summary>
    ''' Releases the locks and drops the command list and the shared collection; called only from
    ''' Dispose(True).
    ''' </summary>
    Private Sub DisposeObjects()
        Try
            disposeSema()

            If _commands IsNot Nothing Then
                _commands.Clear()
                _commands = Nothing
            End If

            If _faLagerPosCollection IsNot Nothing Then
                _faLagerPosCollection.Clear()
                _faLagerPosCollection = Nothing
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Releases each order lock and then the class lock, setting each holder to Nothing afterwards,
    ''' so a second call, such as from Dispose after Execute, does nothing.
    ''' </summary>
    Private Sub disposeSema()
        If _faSemaphoreList IsNot Nothing Then
            For Each sema As Semaphore In _faSemaphoreList.Values
                ToolsErrors.DisposeSemaphore(sema)
            Next
            _faSemaphoreList.Clear()
            _faSemaphoreList = Nothing
        End If
        If _semaBuild IsNot Nothing Then
            ToolsErrors.DisposeSemaphore(_semaBuild)
            _semaBuild = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Managed state is released only when called with True, as Dispose() does.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DisposeObjects()
        End If
    End Sub

    ''' <summary>
    ''' Releases the managed state and then suppresses finalization for this instance.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
