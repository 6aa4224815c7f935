Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Wawi.Absatzplanung
Imports System.Text.RegularExpressions
Imports System.Text

''' <summary>
''' Klasse zur kapselung von Absatzplanungen im UI
''' </summary>
Public Class UIAbsatzPlan

#Region "Interne Member"
    Private _man As Mandant
    Private _uiKey As String
    Private _lfdPlannummer As Integer
    Private _plan As Plan
    Private _uiPositionen As PlanPositionCollection
    Private _dirty As Boolean = False
    Private _kundennummer As String
    Private _kundengruppe As String
    Private _errors As ApplicationStateInfo
#End Region

#Region "Konstruktor"
    Public Sub New(ByVal man As Mandant, ByVal plan As Plan, ByVal uiKey As String, ByVal lfdPlannummer As Integer)
        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        ElseIf plan Is Nothing Then
            Throw New ArgumentNullException("Plan")
        End If

        InitializeUiPlan(man, plan, uiKey, lfdPlannummer)
    End Sub

    Public Sub New(ByVal man As Mandant, ByVal plan As Plan, ByVal uiKey As Integer, ByVal lfdPlannummer As Integer)
        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        ElseIf plan Is Nothing Then
            Throw New ArgumentNullException("plan")
        End If

        ' 0 stands for no key. Any other number becomes its decimal string.
        If uiKey = 0 Then
            'Neue GUID generieren und rein
            InitializeUiPlan(man, plan, Guid.NewGuid().ToString(), lfdPlannummer)
        Else
            InitializeUiPlan(man, plan, uiKey.ToString(), lfdPlannummer)
        End If

    End Sub

    ''' <summary>
    ''' Public and callable again after construction. It replaces Mandant, Plan, key and
    ''' LfdPlannummer but keeps positions, customer data and Dirty.
    ''' </summary>
    Public Sub InitializeUiPlan(ByVal man As Mandant, ByVal plan As Plan, ByVal uiKey As String, ByVal lfdPlannummer As Integer)
        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        ElseIf plan Is Nothing Then
            Throw New ArgumentNullException("plan")
        End If

        ' Keys that parse to the integer 0, such as "0", "+0", "-0" or " 00 ", count as a missing
        ' key. Null or empty also gets a new GUID, so _uiKey is never empty after initialization.
        If Not String.IsNullOrEmpty(uiKey) Then
            Dim result As Integer = 0
            If Integer.TryParse(uiKey, result) Then
                If result = 0 Then
                    'uiKey ist ein Int und hat den Wert 0. Soll das gleiche sein, als 
                    'hätte man Nothing übergeben, da Integer.TryParse (Berücksichtigung des Vorzeichens o.Ä.) funktioniert
                    uiKey = String.Empty
                End If
            End If
        End If

        If String.IsNullOrEmpty(uiKey) Then
            'Es wurde kein key übergeben, dann eine neue GUID generieren und rein
            uiKey = Guid.NewGuid().ToString()
        End If

        _man = man
        _plan = plan
        _uiKey = uiKey
        _lfdPlannummer = lfdPlannummer
    End Sub
#End Region 'Konstruktor

#Region "Properties"
    ''' <summary>
    ''' Wird vom Manager gesetzt. Wird bei der Neuanlage aus einem Template als neue Plannummer benutzt.
    ''' </summary>
    Public Property UiKey() As String
        Get
            Return _uiKey
        End Get
        ' Wird benötigt, da ein UiAbsatzPlan aus dem TemplateManager nach oben gegeben wird und
        '   mit AbsatzPlanId versehen wird, da sich die UiKeys nicht mehr unterscheiden.
        '   Liegen in ein und der selben Oberfläche zwei views (ex. KundenView, SortimentView) übereinander,
        '   so können in einer NewTemp DB mehrere UiAbsatzPläne mit gleicher UiKey (PlanId) stehen. Wird dann
        '   sobald der eine UiAbsatzPlan abgespeichert wird, kann ein anderer View den UiAbsatzPlan anzeigen.
        ' In diesem Moment ist der Key vom Graphen schon auf "" umgestellt. In der NewTemp Database steht
        '   jedoch noch der Graph mit der alten UiKey. Schaltet man in einem anderen View auf Kunde um,
        '   so wird der UiAbsatzPlan im Manager anhand des Suchkeys gesucht und kann nicht gefunden werden.
        '   Da aber in der NewTempDatabase noch ein AbsatzPlan mit der alten UiKey steht, wird ein neuer erzeugt,
        '   im Manager hinzugefügt und kann wieder nicht gefunden werden. Dies geht bei jedem Umschalten in diesem View weiter.
        '   Irgendwann steht es 30/30 in der Datenbank.
        Friend Set(ByVal value As String)
            ' Compares ordinally and case-sensitively. Unlike the customer setters, changing the
            ' key does not set Dirty.
            If Not String.Equals(_uiKey, value) Then
                _uiKey = value
            End If
        End Set
    End Property

    Public ReadOnly Property Mandant() As Mandant
        Get
            Return _man
        End Get
    End Property


    Public Property Plan() As Plan
        Get
            Return _plan
        End Get
        Set(ByVal value As Plan)
            _plan = value
        End Set
    End Property

    Public ReadOnly Property LfdPlannummer() As Integer
        Get
            Return _lfdPlannummer
        End Get
    End Property

    Public ReadOnly Property UiPositionen() As PlanPositionCollection
        Get
            ' Created on first access, so the property never returns Nothing and a plan without
            ' positions saves an empty collection.
            If _uiPositionen Is Nothing Then
                _uiPositionen = New PlanPositionCollection()
            End If
            Return _uiPositionen
        End Get
    End Property

    Private _clause As String = String.Empty

    Public Function Save() As Boolean

        Dim result As Boolean
        Dim transactionPending As Boolean
        ' Inside this block .MainDevice and .Id refer to _man. The inner With command block
        ' switches the target for its own lines only.
        With _man
            Try
                ' A new plan draws its ID before the existence check, so that check finds no row
                ' and the header is inserted. The number is drawn even when the Plannummer check
                ' below returns False.
                If Plan.PlanHandle = 0 Then
                    Plan.PlanHandle = _man.MainDevice.GetTan("ELBELORArtikelPlanung", 0)
                End If

                ' Cleared on every call, so Plan.Errors only reports this save.
                Plan.Errors.Clear()
                ' VB string comparison treats Nothing as equal to String.Empty, so a missing
                ' Plannummer is rejected here too.
                If Plan.Plannummer = String.Empty Then
                    Plan.Errors.AppendError(1, "Plannummer darf nicht leer sein!")
                    Return False
                End If

                Dim isInsert As Boolean = False
                Dim sql As String

                ' This lookup decides between INSERT and UPDATE and runs before the transaction
                ' begins. READUNCOMMITTED also sees rows other connections have not yet committed.
                Using readerExist As IGenericReader = .MainDevice.GenericConnection.ExecuteReader("SELECT PlanID FROM ELBELORArtikelPlanung WITH(READUNCOMMITTED) " & " WHERE PlanID = " & Plan.PlanHandle & " AND Mandant = " & .Id, GenericReaderBehaviour.SingleRow)
                    If Not readerExist.HasRows Then
                        isInsert = True
                    End If
                End Using
                ' The UPDATE leaves Plannummer, DatumErstellt and BenutzerErstellt as first
                ' inserted. It stamps DatumGeaendert with the server's GETDATE(), whereas an
                ' insert uses the client's Date.Now. The command is given all parameters either
                ' way.
                If Not isInsert Then

                    'UPDATE
                    sql = "UPDATE ELBELORArtikelPlanung SET Bezeichnung1=@bezeichnung1, Bezeichnung2=@bezeichnung2, " & _
                    "Matchcode=@matchcode, " & "DatumGeaendert=GETDATE(), BenutzerGeaendert=@benutzerGeaendert, " & _
                    "Planart=@planart, PlanungStart=@planungStart, PlanungEnde=@planungEnde, " & _
                    "Intervall=@intervall, Absatzzeitpunkt=@absatzzeitpunkt, Memo=@memo, " & "Aktiv=@aktiv " & _
                    "WHERE PlanID=@planId AND Mandant=@mandantId"

                Else

                    'INSERT
                    sql = "INSERT INTO ELBELORArtikelPlanung " & "(PlanID, Mandant, Plannummer, Bezeichnung1, Bezeichnung2, " & _
                    "Matchcode, DatumErstellt, BenutzerErstellt, DatumGeaendert, BenutzerGeaendert, Planart, " & _
                    "PlanungStart, PlanungEnde, Intervall, Absatzzeitpunkt, Memo, Aktiv)" & "VALUES" & _
                    "(@planId, @mandantId, @plannummer, @bezeichnung1, @bezeichnung2, @matchcode, @datumErstellt, " & _
                    "@benutzerErstellt, @datumGeaendert, @benutzerGeaendert, @planart, @planungStart, @planungEnde, @intervall, " & _
                    "@absatzzeitpunkt, @memo, @aktiv)"
                End If

                Dim command As IGenericCommand

                command = .MainDevice.GenericConnection.CreateSqlStringCommand(sql)

                With command
                    .AppendInParameter("planId", GetType(Integer), Plan.PlanHandle)
                    .AppendInParameter("mandantId", GetType(Short), _man.Id)
                    .AppendInParameter("plannummer", GetType(String), Plan.Plannummer)
                    .AppendInParameter("bezeichnung1", GetType(String), Plan.Bezeichnung1)
                    .AppendInParameter("bezeichnung2", GetType(String), Plan.Bezeichnung2)
                    .AppendInParameter("matchcode", GetType(String), Plan.Matchcode)
                    .AppendInParameter("datumErstellt", GetType(Date), Date.Now)
                    .AppendInParameter("benutzerErstellt", GetType(String), Plan.BenutzerErstellt)
                    .AppendInParameter("datumGeaendert", GetType(Date), Date.Now)
                    .AppendInParameter("benutzerGeaendert", GetType(String), Plan.BenutzerGeaendert)
                    .AppendInParameter("planart", GetType(Short), Plan.Planart)
                    .AppendInParameter("planungStart", GetType(Date), Plan.PlanungStart)
                    .AppendInParameter("planungEnde", GetType(Date), Plan.PlanungEnde)
                    .AppendInParameter("intervall", GetType(Integer), Plan.IntervallArt)
                    .AppendInParameter("absatzzeitpunkt", GetType(Short), Plan.AbsatzZeitpunkt)
                    .AppendInParameter("memo", GetType(String), Plan.Memo)
                    .AppendInParameter("aktiv", GetType(Short), Plan.IstAktiv)
                End With

                Plan.TermineUpdate()

                'Stammdaten speichern
                .MainDevice.GenericConnection.BeginTransaction()
                ' Set only after BeginTransaction returns, so the Catch rolls back only a
                ' transaction that was opened. Failures in GetTan or the row lookup leave nothing
                ' to roll back.
                transactionPending = True

                command.ExecuteNonQuery()

                'Positionen speichern
                result = Me.PositionenSave()

                ' Header and positions commit together. A successful save leaves Dirty as it was.
                .MainDevice.GenericConnection.CommitTransaction()
                transactionPending = False
                result = True

            Catch
                ' Errors go to Plan.Errors, not to this object's Errors property. Save reports
                ' them by returning False instead of throwing.
                Plan.Errors.AppendError(Err.Number, Err.Description, System.Reflection.MethodBase.GetCurrentMethod.Name)
                If transactionPending Then
                    .MainDevice.GenericConnection.RollbackTransaction()
                End If
                result = False
            End Try
        End With
        Return result
    End Function

    ''' <summary>
    ''' Runs inside the transaction opened by Save and opens none itself. Any failing statement
    ''' throws to Save, which rolls back header and positions together. It returns True on every
    ''' path that does not throw. With an empty collection the delete still runs and nothing is
    ''' inserted.
    ''' </summary>
    Friend Function PositionenSave() As Boolean


        Dim command As IGenericCommand
        Dim cmdText As StringBuilder = New StringBuilder(2048)

        ' Deletes the plan's stored positions, after which every entry in UiPositionen is inserted
        ' again, so the collection must hold every position that is to remain. The inner joins
        ' limit the delete to positions whose article exists in ELBELORArtikel with a matching article
        ' group row. The aliases POS, PL, ART and AGR are the ones ClauseGet rewrites table names
        ' into.
        cmdText.Append("DELETE ELBELORArtikelPlanungPositionen")
        cmdText.Append(" FROM ELBELORArtikelPlanungPositionen POS")
        cmdText.Append(" INNER JOIN ELBELORArtikelPlanung PL")
        cmdText.Append(" ON POS.PlanID=PL.PlanID AND POS.Mandant=PL.Mandant")
        cmdText.Append(" INNER JOIN ELBELORArtikel ART")
        cmdText.Append(" ON POS.Artikelnummer=ART.Artikelnummer AND POS.Mandant=ART.Mandant")
        cmdText.Append(" INNER JOIN ELBELORArtikelgruppen AGR")
        cmdText.Append(" ON ART.Mandant = AGR.Mandant AND ART.Artikelgruppe = AGR.Artikelgruppe")
        cmdText.Append(" AND ART.Hauptartikelgruppe = AGR.Hauptartikelgruppe AND ART.Vaterartikelgruppe = AGR.Vaterartikelgruppe")
        cmdText.Append(" WHERE POS.PlanID=")
        cmdText.Append(Plan.PlanHandle)
        cmdText.Append(" AND POS.Mandant=")
        cmdText.Append(_man.Id)
        cmdText.Append(" ")
        cmdText.Append(Me.ClauseGet())

        _man.MainDevice.GenericConnection.ExecuteNonQuery(cmdText.ToString)

        Dim sql As String

        '1) POS-Daten löschen
        '2) POS-Daten einfügen

        sql = "INSERT INTO ELBELORArtikelPlanungPositionen " & "(PlanPosID, PlanID, Mandant, Artikelnummer, AuspraegungID, " & _
        " Datum, MengeBasis0, MengeBasis1, DatumErstellt, BenutzerErstellt, " & " DatumGeaendert, BenutzerGeaendert) VALUES(@planPosId, @planId, @mandantId, @artikelnummer, @auspraegungId, " & _
        " @datum, @mengeBasis0, @mengeBasis1, @datumErstellt, @benutzerErstellt, " & " @datumGeaendert, @benutzerGeaendert)"


        Dim pos As PlanPosition

        For Each pos In UiPositionen
            With pos
                ' Binds every position to the current plan handle, which for a new plan was drawn
                ' in Save just before.
                .PlanHandle = Plan.PlanHandle
                ' A position keeps its handle across saves. Only positions still at 0 draw a new
                ' number for ELBELORArtikelPlanungPositionen, so a position saved again is inserted
                ' under its old PlanPosID.
                If .PlanPositionHandle = 0 Then
                    .PlanPositionHandle = _man.MainDevice.GetTan("ELBELORArtikelPlanungPositionen", 0)
                End If
                command = _man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)

                With command
                    'variable Parameter
                    .AppendInParameter("planPosId", GetType(Integer), pos.PlanPositionHandle)
                    .AppendInParameter("planId", GetType(Integer), pos.PlanHandle)
                    .AppendInParameter("mandantId", GetType(Short), _man.Id)
                    .AppendInParameter("artikelnummer", GetType(String), pos.Artikelnummer)
                    .AppendInParameter("auspraegungId", GetType(Integer), pos.AuspraegungHandle)
                    .AppendInParameter("datum", GetType(Date), DateToAdo(pos.Datum))
                    .AppendInParameter("mengeBasis0", GetType(Decimal), pos.MengeBasis0)
                    .AppendInParameter("mengeBasis1", GetType(Decimal), pos.MengeBasis1)
                    .AppendInParameter("datumErstellt", GetType(Date), DateToAdo(pos.DatumErstellt))
                    .AppendInParameter("benutzerErstellt", GetType(String), pos.BenutzerErstellt)
                    .AppendInParameter("datumGeaendert", GetType(Date), DateToAdo(pos.DatumGeaendert))
                    .AppendInParameter("benutzerGeaendert", GetType(String), pos.BenutzerGeaendert)

                End With

                command.ExecuteNonQuery()

            End With

        Next pos

        Return True

    End Function
    ''' <summary>
    ''' Hält die Kundennummer
    ''' </summary>
    Public Property Kundennummer() As String
        Get
            Return _kundennummer
        End Get
        Set(ByVal value As String)
            ' Dirty is set only when the value actually changes. Assigning the same string again
            ' leaves it untouched.
            If Not String.Equals(value, _kundennummer) Then
                _dirty = True
                _kundennummer = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hält die Kundengruppe
    ''' </summary>
    Public Property Kundengruppe() As String
        Get
            Return _kundengruppe
        End Get
        Set(ByVal value As String)
            If Not String.Equals(value, _kundengruppe) Then
                _dirty = True
                _kundengruppe = value
            End If
        End Set
    End Property

    Public Property Dirty() As Boolean
        Get
            Return _dirty
        End Get
        Set(ByVal value As Boolean)
            _dirty = value
        End Set
    End Property
    ''' <summary>
    ''' Speichert alle Warnungen/Fehler, die beim Import gemeldet worden sind.
    ''' Bei einem Fehler wird der Import dieser Zeile übersprungen
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            ' Created lazily like UiPositionen. Save does not write here; its errors go to
            ' Plan.Errors.
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property
#End Region 'Properties

#Region "Methods"
    ''' <summary>
    ''' Fügt in die Clause Aliase ein und stellt ein AND voran
    ''' </summary>
    ''' <returns>Bereinigte Where - Clause</returns>
    Private Function ClauseGet() As String

        If _clause = String.Empty Then
            Return String.Empty

        Else
            Dim result As String
            'Kopie der Clause anfertigen
            result = _clause.Trim()

            ' Longer table names are replaced before the names they start with:
            ' ELBELORArtikelPlanungPositionen before ELBELORArtikelPlanung, and ELBELORArtikelGruppen before
            ' ELBELORArtikel. If reversed, "ELBELORArtikelPlanungPositionen.Datum" would become
            ' "PLPositionen.Datum" instead of "POS.Datum". Matching ignores case and also hits the
            ' names inside longer words.
            result = Regex.Replace(result, "ELBELORArtikelPlanungPositionen", "POS", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "ELBELORArtikelPlanung", "PL", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "ELBELORArtikelGruppen", "AGR", RegexOptions.IgnoreCase)
            result = Regex.Replace(result, "ELBELORArtikel", "ART", RegexOptions.IgnoreCase)

            'Anfang der Clause prüfen (Ob wirklich AND am Anfang steht)
            If result.Substring(0, 4).ToUpperInvariant <> "AND " Then
                result = "AND " & result
            End If

            Return result

        End If

    End Function

    Private Shared Function DateToAdo(ByVal value As Date) As Date

        ' Date.MinValue marks an unset date and is stored as 30 December 1899, the zero point of
        ' OLE Automation dates, as returned by DateTime.FromOADate(0).
        If value = Date.MinValue Then
            Return New Date(1899, 12, 30)
        Else
            Return value
        End If

    End Function

#End Region 'Methods

End Class
