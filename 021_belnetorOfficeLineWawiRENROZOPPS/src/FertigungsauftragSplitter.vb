' Splits one production order into several orders of smaller quantities and writes the result to
' the database. The constructors load the source order as the first entry of FaBelege.
' SplitPrepare then reduces the source's quantity and calls AddNewFa for each further order, which
' creates a new order for the same article and copies dates, place, user fields, causers and
' employee-position places from the source. Execute must follow: inside one transaction it writes
' each entry's quantity and target dates onto its order, undoes and recalculates bookings,
' reschedules, optionally books, and saves. Failures are collected in Errors rather than thrown.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Pps
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

Public Class FertigungsauftragSplitter

#Region "Properties"

    ''' <summary>
    ''' Client context for every database access and every order created here; only the
    ''' parameterized constructors set it.
    ''' </summary>
    Private _man As Mandant
    Private _errors As ApplicationStateInfo

    ''' <summary>
    ''' Collects the errors logged by Execute and those reported by the article helper and by order
    ''' creation; callers must inspect it, because Execute does not rethrow.
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
    End Property

    Private _faBelege As FertigungsauftragCol
    ''' <summary>
    ''' Entry 0 holds the order loaded by the constructor; SplitPrepare and AddNewFa append the
    ''' split-off orders, each wrapped with its own quantity and dates.
    ''' </summary>
    Public ReadOnly Property FaBelege() As FertigungsauftragCol
        Get
            If _faBelege Is Nothing Then _faBelege = New FertigungsauftragCol
            Return _faBelege
        End Get
    End Property

    Private _faBelegSource As Fertigungsauftrag.Beleg
    Public Property FaBelegSource() As Fertigungsauftrag.Beleg
        Get
            If _faBelegSource Is Nothing Then _faBelegSource = New Fertigungsauftrag.Beleg(_man)

            ' The getter returns the Beleg of entry 0 of FaBelege, so FaBelege must not be empty,
            ' and a value assigned through the setter is replaced by that Beleg on the next read.
            _faBelegSource = FaBelege(0).FaBeleg

            Return _faBelegSource
        End Get
        Set(ByVal value As Fertigungsauftrag.Beleg)
            _faBelegSource = value
        End Set
    End Property

    Private _faBelID As Integer
    Public ReadOnly Property FaBelID As Integer
        Get
            Return _faBelID
        End Get
    End Property

    ''' <summary>
    ''' Gibt an, ob alle Positionen, die eingelastet werden müssen, auch eingelastet werden sollen.
    ''' Sie werden auf jedenfall als Disposition (eingelastet) ins Dispobuch übertragen.
    ''' </summary>
    Private _einlasten As Boolean
    Public Property Einlasten As Boolean
        Get
            Return _einlasten
        End Get
        Set(value As Boolean)
            _einlasten = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt an, ob alle Positionen des Auftrages mit allen Unterbaugruppen bearbeitet werden sollen.
    ''' </summary>
    Private _mitUnterbaugruppen As Boolean
    Public Property MitUnterbaugruppen As Boolean
        Get
            Return _mitUnterbaugruppen
        End Get
        Set(value As Boolean)
            _mitUnterbaugruppen = value
        End Set
    End Property

    Private _dezimalstellen As Short
    Public ReadOnly Property Dezimalstellen() As Short
        Get
            ' Read fresh from the article table on every access, using the source order's article
            ' number; SplitPrepare uses it as the number of decimals when rounding the per-order
            ' quantity.
            Dim sWhereDez As String = String.Format("Mandant={0} and Artikelnummer={1}", _man.Id, SqlStrings.ToSqlString(FaBelegSource.Artikelnummer))
            _dezimalstellen = _man.MainDevice.GenericConnection.Lookup.GetInt16("Dezimalstellenlager", "Khkartikel With (ReadUncommitted)", sWhereDez)

            Return _dezimalstellen
        End Get
    End Property
#End Region 'Properties

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal man As Mandant, ByVal faBelID As Integer)
        MyBase.New()

        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If faBelID <= 0 Then Throw New ArgumentNullException("Fertigungsauftrag")

        _man = man
        _faBelID = faBelID

        Dim fa As New abaFertigungsauftrag(man, faBelID)
        If faBelID > 0 Then
            ' MitUnterbaugruppen still has its default False here, so this constructor never loads
            ' sub-assembly orders.
            fa.FaBeleg.Load(faBelID, MitUnterbaugruppen)
        End If

        fa.LfdNr = 1
        Me.FaBelege.Add(fa)
    End Sub

    Public Sub New(ByVal man As Mandant, ByVal faBelID As Integer, ByVal bMitUnterbaugruppen As Boolean)
        MyBase.New()

        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If faBelID <= 0 Then Throw New ArgumentNullException("Fertigungsauftrag")

        _man = man
        _faBelID = faBelID
        ' Stored before loading, so loading, recalculation and saving include sub-assembly orders
        ' when it is True.
        _mitUnterbaugruppen = bMitUnterbaugruppen

        Dim fa As New abaFertigungsauftrag(man, faBelID)
        If faBelID > 0 Then
            fa.FaBeleg.Load(faBelID, bMitUnterbaugruppen)
        End If

        fa.LfdNr = 1
        Me.FaBelege.Add(fa)
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Saves every order of the prepared split in one transaction, so a failure on any order rolls
    ''' back the whole split.
    ''' </summary>
    Public Sub Execute()
        Dim bInTransaction As Boolean = False

        Try
            _man.MainDevice.GenericConnection.BeginTransaction()
            ' Set only after BeginTransaction succeeds, so Finally rolls back only a transaction
            ' that was opened and not yet committed.
            bInTransaction = True
            'Bereitsgestellte Mengen auf neue Mengen setzen
            'Starttermine, Endtermine ermitteln und setzen.
            For Each auftrag As abaFertigungsauftrag In FaBelege
                ' The values held on the wrapper entry are written onto the order, so quantities
                ' and dates set on the entries take precedence over those on the Beleg.
                auftrag.FaBeleg.Fertigungsmenge = auftrag.Fertigungsmenge
                auftrag.FaBeleg.SollStarttermin = auftrag.SollStarttermin
                auftrag.FaBeleg.SollEndtermin = auftrag.SollEndtermin
                ' Bookings are undone first, sub-orders before their parent, so that the later
                ' Einlasten books against the recalculated quantities.
                einlastenUndo(auftrag.FaBeleg)
                auftrag.FaBeleg.Recalc(Me.MitUnterbaugruppen)
                ' Propagates the new position quantities to directly linked sub-orders only; it
                ' does not recurse further.
                recalcSubBelege(auftrag.FaBeleg)

                'aktualisieren der Termine
                auftrag.FaBeleg.Terminieren()
                'Falls gewünscht, dann sämtliche einlastbaren Positionen einlasten (buchen).
                If Einlasten Then
                    If Not auftrag.FaBeleg.Einlasten(Me.MitUnterbaugruppen) Then
                        Throw New OfficeLineException(25020, auftrag.Errors.GetDescriptionSummary())
                    End If
                End If
                ' -1 is True in VB's integer convention; the flag is set on every order just
                ' before it is saved.
                auftrag.FaBeleg.GarritixProperties.ShortValues("belnetorUnterFaNichtZusammenfassen") = -1

                If Not auftrag.FaBeleg.Save(Me.MitUnterbaugruppen, True) Then
                    Throw New OfficeLineException(25020, auftrag.Errors.GetDescriptionSummary())
                End If
            Next

            If bInTransaction Then
                _man.MainDevice.GenericConnection.CommitTransaction()
                bInTransaction = False
            End If

        Catch ex As Exception
            ' Any exception, including the OfficeLineException 25020 thrown above, ends here: it
            ' is logged into Errors and not rethrown, and Finally then rolls back.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)
        Finally
            If bInTransaction Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' teilerModus EqualDivides
    ''' --> Dividieren der Menge des FA mit Teiler.  
    '''         Errechnet wird die Anzahl der Fertigungsaufträge = Übertrag des Restes auf einen FA 
    '''         Errechnet wird die Menge der Fertigungsaufträge = iFertigungsmenge / FaBelege.Count
    ''' teilerModus NumberDivides
    ''' --> Teiler ist die Anzahl der FA, welche zu erzeugen sind
    '''         Errechnet wird die Fertigungsmenge der Fertigungsaufräge = iFertigungsmenge / iOrderCount
    ''' </summary>
    Public Sub SplitPrepare(ByVal factor As Decimal, ByVal teilerModus As abaPpsEnum.FertigungsauftragSplitModus)
        Dim faBeleg As Fertigungsauftrag.Beleg
        Dim orderCount As Short
        Dim orderMenge, rest As Decimal
        Dim tempMenge As Decimal

        If Not FaBelege.Count > 0 Then Exit Sub

        ' With more than one entry, a previous split is undone first: unsaved split-off orders are
        ' dropped and saved ones get back the quantity remembered in USER_FertigungsmengeAlt, so
        ' the calculation below starts again from the original quantity.
        If FaBelege.Count > 1 Then
            'Den ersten Auftrag nicht löschen.
            For index As Integer = FaBelege.Count - 1 To 0 Step -1
                faBeleg = FaBelege(index).FaBeleg
                'Lösche alle erstellten Fertigungsaufträge aus dem FA-Block.
                'Wenn die Belege Handle > 0 übernehmen wir die Daten aus der DB.
                'Das Resultat kann kein neuer Fertigungsauftrag sein.
                If faBeleg.BelegHandle <= 0 Then
                    FaBelege.RemoveAt(index)
                Else
                    faBeleg.Fertigungsmenge = ConversionHelper.ToDecimal(FaBelegSource.UserDefinedField("USER_FertigungsmengeAlt"))
                    faBeleg.Sollmenge = ConversionHelper.ToDecimal(FaBelegSource.UserDefinedField("USER_FertigungsmengeAlt"))
                    'Setzen des Starttermins und Endtermins kommt später.
                End If
            Next
        End If

        ' A non-positive factor only resets a previous split and creates no new orders.
        If factor > 0 Then
            orderCount = 0
            orderMenge = 0
            rest = 0
            tempMenge = FaBelegSource.Fertigungsmenge

            Select Case teilerModus
                Case abaPpsEnum.FertigungsauftragSplitModus.belnetorOrderSplitModusEqualDivides
                    'Dividieren der Menge des FA mit Teiler. Errechnet wird die Anzahl der Fertigungsaufträge = Übertrag des Restes auf einen FA
                    'Auftragsmenge
                    If (Fix(FaBelegSource.Fertigungsmenge / factor) <> FaBelegSource.Fertigungsmenge / factor) Then
                        orderCount = ConversionHelper.ToInt16(Fix(FaBelegSource.Fertigungsmenge / factor) + 1)
                    Else
                        orderCount = ConversionHelper.ToInt16(FaBelegSource.Fertigungsmenge / factor)
                    End If
                    'OrderMenge
                    orderMenge = Math.Min(factor, FaBelegSource.Fertigungsmenge)
                Case abaPpsEnum.FertigungsauftragSplitModus.belnetorOrderSplitModusNumberDivides
                    'Teiler ist die Anzahl der FA, welche zu erzeugen sind
                    'Auftragsmenge
                    orderCount = ConversionHelper.ToInt16(factor)
                    'OrderMenge
                    orderMenge = Math.Round(FaBelegSource.Fertigungsmenge / factor, Dezimalstellen)
            End Select

            ' The original quantity is remembered before the source is reduced; a later
            ' SplitPrepare that finds split-off entries restores it from here.
            FaBelegSource.UserDefinedField("USER_FertigungsmengeAlt") = FaBelegSource.Fertigungsmenge

            'Setzen der Werte für den ersten Fertigungsauftrag
            FaBelegSource.Fertigungsmenge = orderMenge
            FaBelegSource.Sollmenge = orderMenge
            FaBelegSource.Recalc(MitUnterbaugruppen)
            ' rest is the quantity that still has to go to further orders after the first order's
            ' share.
            rest = tempMenge - orderMenge
            For i As Integer = 2 To orderCount
                ' The last planned order, or any order once the remainder is smaller than
                ' orderMenge, receives exactly the remainder, so nothing left over is lost.
                If rest < orderMenge Or i = orderCount Then
                    Me.AddNewFa(rest)
                ElseIf rest >= orderMenge Then
                    Me.AddNewFa(orderMenge)
                End If

                'Rest neu zuweisen
                rest = rest - orderMenge

                'OrderMenge und Rest wird unterschiedlich behandelt.
                If rest <= 0 Then Exit For
            Next
        End If

    End Sub

    ''' <summary>
    ''' Creates one split-off order for the given quantity as a copy of the source and appends it to
    ''' FaBelege; nothing is saved until Execute.
    ''' </summary>
    Public Sub AddNewFa(ByVal fertigungsmenge As Decimal)
        Dim fa As New abaFertigungsauftrag
        fa.FaBeleg = getNewFaBeleg(Me.FaBelegSource)
        replicateFaBelege(fa.FaBeleg, Me.FaBelegSource)

        fa.FaBeleg.Fertigungsmenge = fertigungsmenge
        'Verursachermengenänderung
        recalcVerbraucher(fa.FaBeleg, fa.FaBeleg.Fertigungsmenge)

        'Starttermin und Endtermin
        fa.LfdNr = FaBelege.Count + 1
        ' Copied onto the wrapper because Execute writes the wrapper values back onto the order
        ' before saving.
        fa.Fertigungsmenge = fa.FaBeleg.Fertigungsmenge
        fa.SollStarttermin = fa.FaBeleg.SollStarttermin
        fa.SollEndtermin = fa.FaBeleg.SollEndtermin

        fa.FaBeleg.Recalc(MitUnterbaugruppen)
        fa.FaBeleg.Terminieren()
        Me.FaBelege.Add(fa)
    End Sub
#End Region

#Region "privat functions"
    ''' <summary>
    ''' rechnet den Verursacher in einem Fertigungsauftrag um.
    ''' </summary>
    ''' <remarks>Die Mengen werden alle in Basis gerechnet.</remarks>
    Private Sub recalcVerbraucher(ByVal faBeleg As Fertigungsauftrag.Beleg, ByVal fertigungsmenge As Decimal)
        Dim artHelper As New belnetor.OfficeLine.Integration.ArtikelHelperOL(Me._man, faBeleg.Artikelnummer, faBeleg.AuspraegungsHandle, Me.Errors)
        ' The quantity is converted to the article's base unit once; every causer then gets the
        ' same quantity and base quantity.
        Dim mengebasis As Decimal = artHelper.GetMengeBasis(fertigungsmenge, ArtikelMengenart.ArtikelMengenartBasis)

        For i As Integer = 0 To faBeleg.VerursacherCollection.Count - 1
            faBeleg.VerursacherCollection(i).Menge = fertigungsmenge
            ' Each causer must be a BedarfVerursacherBasis, otherwise DirectCast throws an
            ' InvalidCastException.
            DirectCast(faBeleg.VerursacherCollection(i), BedarfVerursacherBasis).MengeBasis = mengebasis
        Next
    End Sub

    Private Sub replicateFaBelege(ByVal faBelegDestination As Fertigungsauftrag.Beleg, ByVal sourceFaBeleg As Fertigungsauftrag.Beleg)
        'Starttermin, Endtermin, Bereich übernehmen
        faBelegDestination.SollStarttermin = sourceFaBeleg.SollStarttermin
        faBelegDestination.SollEndtermin = sourceFaBeleg.SollEndtermin
        faBelegDestination.PlatzHandle = sourceFaBeleg.PlatzHandle
        faBelegDestination.Aenderungsindex = -1

        'Alle Benutzerdefinierten Felder kopieren
        Try
            For Each field As UserDefinedField In sourceFaBeleg.UserDefinedFields
                ' Only fields that exist on the destination are copied; an exception during the
                ' copy is swallowed, which leaves the remaining fields uncopied.
                If faBelegDestination.UserDefinedFields.Contains(field.Name) Then
                    faBelegDestination.UserDefinedField(field.Name) = field.Value
                End If
            Next
        Catch ex As Exception
            'Ist unkritisch.
        End Try

        ' Records the source order's handle so each split-off order can be traced back to its
        ' source.
        faBelegDestination.UserDefinedField("USER_SourceBelID") = sourceFaBeleg.BelegHandle

        ' Causers are copied before positions, and both copies run after the fields above are set.
        replicateVerursacher(faBelegDestination, sourceFaBeleg)
        replicateFaBelegePositionen(faBelegDestination, sourceFaBeleg)
    End Sub

    Private Sub replicateFaBelegePositionen(ByVal faBelegDestination As Fertigungsauftrag.Beleg, ByVal sourceFaBeleg As Fertigungsauftrag.Beleg)
        'Für jede Position im Arbeinsgang Mitarbeiter
        For Each posDestination As Fertigungsauftrag.BelegPosition In faBelegDestination.Positionen
            ' Only MA positions are matched: the first MA source position with the same resource
            ' number and characteristic handle supplies the place, and unmatched positions keep
            ' their own.
            If posDestination.RessourceTyp <> "MA" Then Continue For

            For Each posSource As Fertigungsauftrag.BelegPosition In sourceFaBeleg.Positionen
                If posSource.RessourceTyp <> "MA" OrElse posDestination.RessourceNummer <> posSource.RessourceNummer Then Continue For

                If posDestination.AuspraegungsHandle <> posSource.AuspraegungsHandle Then Continue For

                posDestination.PlatzHandle = posSource.PlatzHandle
                Exit For
            Next
        Next
    End Sub

    Private Function getNewFaBeleg(ByVal sourceFaBeleg As Fertigungsauftrag.Beleg) As Fertigungsauftrag.Beleg
        Dim newFaBeleg As Fertigungsauftrag.Beleg
        ' Creates a fresh order for the source's article, characteristic and variant, including
        ' sub-assemblies when MitUnterbaugruppen is True; problems are reported into Errors.
        newFaBeleg = belnetor.OfficeLine.Integration.PPSIntegration.CreateFertigungsauftrag(_man, sourceFaBeleg.Artikelnummer, sourceFaBeleg.AuspraegungsHandle, sourceFaBeleg.Variante, Me.MitUnterbaugruppen, Me.Errors)
        Return newFaBeleg
    End Function

    Private Sub replicateVerursacher(ByVal faBelegDestination As Fertigungsauftrag.Beleg, ByVal sourceFaBeleg As Fertigungsauftrag.Beleg)
        ' Walking the source backwards adds the copies to the destination in reverse order.
        For position As Integer = sourceFaBeleg.VerursacherCollection.Count - 1 To 0 Step -1
            'Quelle
            Dim vSource As New Fertigungsauftrag.BelegVerursacher(_man, sourceFaBeleg.BelegHandle)
            vSource = sourceFaBeleg.VerursacherCollection(position)
            'Ziel
            Dim vDestination As New Fertigungsauftrag.BelegVerursacher(_man, faBelegDestination.BelegHandle)
            vDestination.Menge = vSource.Menge
            vDestination.MengeBasis = vSource.MengeBasis
            vDestination.ReferenzHandle = vSource.ReferenzHandle
            vDestination.ReferenzSubHandle = vSource.ReferenzSubHandle
            vDestination.VerursacherHandle = vSource.VerursacherHandle
            vDestination.VerursacherSubHandle = vSource.VerursacherSubHandle
            vDestination.VerursacherTyp = vSource.VerursacherTyp

            faBelegDestination.VerursacherCollection.Add(vDestination)
        Next
    End Sub


    Private Sub einlastenUndo(ByVal faBeleg As Fertigungsauftrag.Beleg)
        ' Recurses depth-first, so sub-orders are undone before their parent; orders that are not
        ' booked are left as they are.
        For Each unterBeleg As Fertigungsauftrag.Beleg In faBeleg.Belege
            einlastenUndo(unterBeleg)
        Next

        If Not faBeleg.IstEingelastet Then Exit Sub

        faBeleg.EinlastenUndo()
    End Sub

    Private Sub recalcSubBelege(ByVal faBeleg As Fertigungsauftrag.Beleg)
        For Each position As Fertigungsauftrag.BelegPosition In faBeleg.Positionen
            If position.RessourceTyp = "MA" Or position.RessourceTyp = "VS" Then
                ' Only MA and VS positions that point to a loaded sub-order are handled, and only
                ' when MitUnterbaugruppen is True.
                If Me.MitUnterbaugruppen And position.BelegHandleNachfolgerIntern <> 0 Then
                    If faBeleg.Belege.Contains(CStr(position.BelegHandleNachfolgerIntern)) Then
                        'Falls die Ressource keine Baugruppe bezogen hat, dann wird auch ein UnterBeleg erzeugt. 
                        'Dieser vererbt die Belegmenge des Startbeleges, d.h. bezogene Menge an der Baugruppenposition des Startbeleges.
                        Dim unterBeleg As Fertigungsauftrag.Beleg = faBeleg.Belege.Item(CStr(position.BelegHandleNachfolgerIntern))
                        ' The sub-order's target quantity always follows the position, but its
                        ' production quantity follows only while the sub-order is neither booked
                        ' nor started.
                        unterBeleg.Sollmenge = position.Fertigungsmenge
                        If Not unterBeleg.IstEingelastet And Not unterBeleg.IstBegonnen Then
                            unterBeleg.Fertigungsmenge = position.Fertigungsmenge
                        End If
                    End If
                End If
            End If
        Next
    End Sub
#End Region

End Class
