' Schedules a production order tree, meaning a root order and its nested sub-orders, either
' backward from the root's end date or forward from its start date, as chosen by a mandant
' property. The constructor loads the stored scheduling config and stops early if that config says
' to ignore scheduling. Otherwise it builds the tree from the root, collects the buffer and
' replenishment times of each order bottom-up, and marks which orders to recalculate through a
' GarritixProperties flag. ExecuteTerminierung then calls Recalc and Validate, saves the root and
' deletes the stored config. Recalc also writes a config with IgnoreTerminierung set, so that
' scheduling is not repeated.
Imports System.Linq
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools

Public Class FaTerminierungsHelper

    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _fabeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
    ''' <summary>
    ''' Level of the initial order within the tree; markFaToRecalc compares each order's level
    ''' against it to decide what to recalculate.
    ''' </summary>
    Private _ebeneFaBeleg As Short
    Private _rootFaBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg
    Private _config As ArtikelFaTerminierungsConfig
    ''' <summary>
    ''' 0 selects backward scheduling and 1 selects forward scheduling; Recalc computes nothing for
    ''' any other value.
    ''' </summary>
    Private _terminierung As Short
    Private _zeitenFertigungsauftraege As ArtikelFaTerminierungsZeitenCol

    Public Sub New(ByVal man As Mandant, ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        _man = man
        _fabeleg = faBeleg

        _config = ArtikelFaTerminierungsConfig.GetTerminierungsConfig(man, faBeleg)

        ' An early exit leaves the root, the times and the direction unset, which is why every
        ' public method checks IgnoreTerminierung first.
        If _config.IgnoreTerminierung Then Exit Sub

        _terminierung = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250207814))

        ' The root must exist before the times are collected and the orders are marked, because
        ' both of those steps walk the tree from the root.
        initRootBeleg(man, faBeleg)

        initZeiten(_rootFaBeleg)

        markFaToRecalc()
    End Sub

    Public ReadOnly Property ZeitenFertigungsauftraege() As ArtikelFaTerminierungsZeitenCol
        Get
            If _zeitenFertigungsauftraege Is Nothing Then _zeitenFertigungsauftraege = New ArtikelFaTerminierungsZeitenCol
            Return _zeitenFertigungsauftraege
        End Get
    End Property

    Private Sub initRootBeleg(ByVal man As Mandant, ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
        ' A level of 0 is treated as 1 before the value is passed to InitFaStruktur.
        If _ebeneFaBeleg = 0 Then _ebeneFaBeleg = 1
        _rootFaBeleg = FaBelegData.InitFaStruktur(man, faBeleg, _ebeneFaBeleg)
    End Sub

    Private Sub markFaToRecalc()
        Dim ebeneCurrent As Short = 1
        markFaToRecalc(_rootFaBeleg, ebeneCurrent)
    End Sub

    Private Sub markFaToRecalc(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal ebeneCurrent As Short)
        ' The flag is cleared first, so an order is recalculated only if one of the rules below
        ' sets it to -1.
        faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA) = 0

        ' Verarbeitungsbeleg
        If faBeleg.Belegnummer = 0 Then
            ' An order with Belegnummer 0 is always marked, whatever its level.
            faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA) = -1
            ' initiale Belegebene
        ElseIf faBeleg Is _fabeleg Then
            faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA) = -1
        Else

            ' The root is at level 1, its children at level 2, and so on. Example: if
            ' _ebeneFaBeleg is 2, level 1 orders count as upper orders, other level 2 orders as
            ' parallel orders and level 3 and deeper as sub-orders, and each kind is marked only
            ' when its config flag is set.
            If ebeneCurrent < _ebeneFaBeleg And _config.TermMitOberauftraege Then
                faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA) = -1
            End If
            If ebeneCurrent = _ebeneFaBeleg And _config.TermMitParallelauftraege Then
                faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA) = -1
            End If
            If ebeneCurrent > _ebeneFaBeleg And _config.TermMitUnterauftraege Then
                faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA) = -1
            End If
        End If


        If ConversionHelper.ToBoolean(faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA)) Then
            ' A started order loses its mark unless the config allows scheduling started orders;
            ' this applies even to the initial order.
            If faBeleg.IstBegonnen And Not _config.TermMitBegonneneAuftraege Then
                faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA) = 0
            End If
        End If

        ' ebeneCurrent is passed ByVal, so the increment affects only the children of this order,
        ' and all of them share the same level.
        If faBeleg.Belege.Count > 0 Then
            ebeneCurrent += 1
        End If
        For Each fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In faBeleg.Belege
            markFaToRecalc(fa, ebeneCurrent)
        Next
    End Sub

    Public Sub Validate()
        If _config.IgnoreTerminierung Then Exit Sub
    End Sub

    Private Sub Validate(ByVal parentFa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)

        For Each fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In faBeleg.Belege
            Validate(faBeleg, fa)
        Next

        If faBeleg.SollEndtermin > parentFa.SollStarttermin Then
            Dim msg As String = String.Format(My.Resources.ErrParentFaLiegtVorUnterFa, parentFa.BelegHandle, faBeleg.BelegHandle)
            _rootFaBeleg.Errors.AppendError(25020, msg)
            Throw New OfficeLineException(25020, msg)
        End If

        ' - Startdatum in der Vergangenheit 
        If faBeleg.SollStarttermin < Date.Now.Date Then
            Dim msg As String = String.Format(My.Resources.ErrFaLiegtVorHeutigemDatum, faBeleg.BelegHandle)
            _rootFaBeleg.Errors.AppendError(25020, msg)
            Throw New OfficeLineException(25020, msg)
        End If
    End Sub

    Public Sub Recalc()
        If _config.IgnoreTerminierung Then Exit Sub
        ' Looks up the root's times by its handle; initZeiten must have added them.
        Dim rootzeiten As ArtikelFaTerminierungsZeiten = ZeitenFertigungsauftraege(_rootFaBeleg.BelegHandle)

        Dim date0 As Date
        If _terminierung = 0 Then
            If _config.InitialBelegHandle <> _rootFaBeleg.BelegHandle Then
                ' Example: with SollEndtermin on the 10th, PufferzeitNachUse 2 and no shift, date0
                ' is the 12th. calculateRueckwaerts subtracts the 2 again, so the root's
                ' SollEndtermin stays on the 10th.
                date0 = _rootFaBeleg.SollEndtermin.AddDays(_config.SollEndShiftDays + rootzeiten.PufferzeitNachUse)
            Else
                date0 = _rootFaBeleg.SollEndtermin.AddDays(rootzeiten.PufferzeitNachUse)
            End If
            calculateRueckwaerts(_rootFaBeleg, date0, rootzeiten, _config.TermTrotzAG)
        ElseIf _terminierung = 1 Then
            If _config.InitialBelegHandle <> _rootFaBeleg.BelegHandle Then
                ' Mirrors the backward case: PufferzeitVorUse is subtracted here and added back by
                ' calculateVorwaerts, so without a shift the root's SollStarttermin is unchanged.
                date0 = _rootFaBeleg.SollStarttermin.AddDays(_config.SollStartShiftDays - rootzeiten.PufferzeitVorUse)
            Else
                date0 = _rootFaBeleg.SollStarttermin.AddDays(-1 * rootzeiten.PufferzeitVorUse)
            End If
            calculateVorwaerts(_rootFaBeleg, date0, rootzeiten, _config.TermTrotzAG)
        End If

        ' GARRITIX-Properties zurücksetzen, damit erneute Terminierung nicht zweimal stattfindet
        ArtikelFaTerminierungsConfig.SetTerminierungsConfig(_man, _rootFaBeleg, New ArtikelFaTerminierungsConfig() With {.IgnoreTerminierung = True, .NewBeleg = _config.NewBeleg}, True)
    End Sub

    Public Sub ExecuteTerminierung()
        If _config.IgnoreTerminierung Then Exit Sub

        If _rootFaBeleg Is Nothing Then
            initRootBeleg(_man, _fabeleg)
        End If
        ' For a new order, the work is done only when the initial order is itself the root.
        If _config.NewBeleg And Not (_fabeleg Is _rootFaBeleg) Then Exit Sub

        ' Dates are calculated before Validate runs, and both happen before the root is saved.
        Recalc()
        Validate()
        _config.NewBeleg = False
        _rootFaBeleg.Save(True)

        ' The stored config is removed only after a successful save, because an exception thrown
        ' earlier skips this line.
        ArtikelFaTerminierungsConfig.DeleteConfig(_man, _rootFaBeleg)
    End Sub

    Private Sub calculateRueckwaerts(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal endDate As Date, ByVal termZeiten As ArtikelFaTerminierungsZeiten, ByVal termTrotzAg As Boolean)
        ' Example: an endDate of the 20th, PufferzeitNachUse 2, Wiederbeschaffungszeit 5 and
        ' PufferzeitVorUse 1 give SollEndInklPuffer 20th, SollEndtermin 18th, SollStarttermin 13th
        ' and SollStartInklPuffer 12th.
        Dim startSollStart As Date = endDate
        Dim startBedarfstermin As Date = endDate.AddDays(-1 * termZeiten.PufferzeitNachUse)
        Dim endSollStart As Date = startBedarfstermin.AddDays(-1 * termZeiten.Wiederbeschaffungszeit)
        Dim endSollEnd As Date = endSollStart.AddDays(-1 * termZeiten.PufferzeitVorUse)

        ' The dates above are computed whether or not this order is marked, so unmarked orders
        ' still pass their dates on to their sub-orders.
        If ConversionHelper.ToBoolean(faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA)) Then
            faBeleg.TerminierungsArt = 0
            If _config.TermMitBegonneneAuftraege Or Not faBeleg.IstBegonnen Then
                If _config.TermMitBegonneneAuftraege Or Not faBeleg.IstBegonnen Then
                    faBeleg.UserDefinedField(My.Resources.UserFieldFaBelegSollEndInklPuffer) = startSollStart
                    faBeleg.SollEndtermin = startBedarfstermin
                    faBeleg.SollStarttermin = endSollStart
                    faBeleg.UserDefinedField(My.Resources.UserFieldFaBelegSollStartInklPuffer) = endSollEnd
                    Dim AGPos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition = faBeleg.Positionen.Where(Function(x) x.RessourceTyp = "AG").FirstOrDefault()
                    ' When an AG position exists and termTrotzAg is False, scheduling is handed to
                    ' Terminieren, and the Exit Sub also skips this order's sub-orders below.
                    If Not AGPos Is Nothing And Not termTrotzAg Then
                        faBeleg.Terminieren()
                        Exit Sub
                    End If
                    For Each position As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition In faBeleg.Positionen.Where(Function(x) x.RessourceTyp = "MA")
                        ' terminieren der MA 
                        position.Bedarfstermin = faBeleg.SollStarttermin
                        ' Each MA position receives the order's start date as its demand date and
                        ' takes over the order's start and end dates.
                        position.SollStarttermin = faBeleg.SollStarttermin
                        position.SollEndtermin = faBeleg.SollEndtermin
                    Next
                End If
            End If
        End If

        For Each fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In faBeleg.Belege
            ' Each sub-order must end one day before this order's buffered start. In the example
            ' above, that is the 11th.
            calculateRueckwaerts(fa, endSollEnd.AddDays(-1), ZeitenFertigungsauftraege(fa.BelegHandle), termTrotzAg)
        Next

    End Sub

    Private Sub calculateVorwaerts(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg, ByVal startDate As Date, ByVal termZeiten As ArtikelFaTerminierungsZeiten, ByVal termTrotzAg As Boolean)
        Dim startSollEnd As Date = startDate
        ' Example: a startDate of the 1st, PufferzeitVorUse 1, Wiederbeschaffungszeit 5 and
        ' PufferzeitNachUse 2 give SollStartInklPuffer 1st, SollStarttermin 2nd, SollEndtermin 7th
        ' and SollEndInklPuffer 9th.
        Dim startBedarfstermin As Date = startDate.AddDays(termZeiten.PufferzeitVorUse)
        Dim endSollStart As Date = startBedarfstermin.AddDays(termZeiten.Wiederbeschaffungszeit)
        Dim endSollEnd As Date = endSollStart.AddDays(termZeiten.PufferzeitNachUse)

        If ConversionHelper.ToBoolean(faBeleg.GarritixProperties.ShortValues(My.Resources.Resources.belnetorTermRecalcFA)) Then
            faBeleg.TerminierungsArt = 1
            If _config.TermMitBegonneneAuftraege Or Not faBeleg.IstBegonnen Then
                If _config.TermMitBegonneneAuftraege Or Not faBeleg.IstBegonnen Then
                    faBeleg.UserDefinedField(My.Resources.UserFieldFaBelegSollStartInklPuffer) = startSollEnd
                    faBeleg.SollStarttermin = startBedarfstermin
                    faBeleg.SollEndtermin = endSollStart
                    faBeleg.UserDefinedField(My.Resources.UserFieldFaBelegSollEndInklPuffer) = endSollEnd
                    Dim AGPos As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition = faBeleg.Positionen.Where(Function(x) x.RessourceTyp = "AG").FirstOrDefault()
                    If Not AGPos Is Nothing And Not termTrotzAg Then
                        faBeleg.Terminieren()
                        Exit Sub
                    End If
                    For Each position As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition In faBeleg.Positionen.Where(Function(x) x.RessourceTyp = "MA")
                        ' terminieren der MA 
                        position.Bedarfstermin = faBeleg.SollStarttermin
                        position.SollStarttermin = faBeleg.SollStarttermin
                        position.SollEndtermin = faBeleg.SollEndtermin
                    Next
                End If
            End If
        End If

        For Each fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In faBeleg.Belege
            ' The expression evaluates to -(DurationDays + 1). Example: with DurationDays 4, the
            ' sub-order's start date lies 5 days before this order's buffered start.
            Dim endDate As Date = startSollEnd.AddDays(-1 * ZeitenFertigungsauftraege(fa.BelegHandle).DurationDays - 1)
            calculateVorwaerts(fa, endDate, ZeitenFertigungsauftraege(fa.BelegHandle), termTrotzAg)
        Next
    End Sub

    Private Sub initZeiten(ByVal faBeleg As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)
        ' Children are processed before their parent, so the collection fills bottom-up.
        For Each fa As Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg In faBeleg.Belege
            initZeiten(fa)
        Next

        Dim zFa As ArtikelFaTerminierungsZeiten = New ArtikelFaTerminierungsZeiten(_man, faBeleg)
        ' An entry whose CollectionKey is already present is not added again, so the first entry
        ' added for a key is kept.
        If Not ZeitenFertigungsauftraege.Contains(zFa.CollectionKey) Then ZeitenFertigungsauftraege.Add(zFa)
    End Sub

End Class
