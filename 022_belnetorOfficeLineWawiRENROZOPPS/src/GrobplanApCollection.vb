' Holds the Grobplan entries, keyed by their CollectionKey, and works across the tree beneath
' them: entry, article, interval, and the Fa records of each interval. Fa records are linked
' parent to child through StuecklistenArtikelFa. InitStuecklistenArtikelByElement finds the parent
' for any record, and RefreshStuecklistenArtikelInklElemente uses it to set the parent's pallet
' count and to recompute the quantity of every child. The read-only properties sum quantities,
' rest amounts and pallets over entries whose AnzeigeGrobplan is set, either by workstation or by
' packaging line and interval. They also report the lowest FaBelId among unlinked records and
' whether any shown record is Dirty.
Imports System.Collections.ObjectModel

Public Class GrobplanApCollection
    Inherits KeyedCollection(Of String, Entity.Grobplan.GrobplanAp)

#Region "Add/Item/Clear/Exists/generic"

    ''' <summary>
    ''' Adding an entry whose CollectionKey is already present throws ArgumentException, as
    ''' KeyedCollection does.
    ''' </summary>
    Public Overloads Sub Add(ByVal kwAp As Entity.Grobplan.GrobplanAp)
        MyBase.Add(kwAp)
    End Sub

    Public Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' Looks up by key, not by reference, so a different object with the same CollectionKey also
    ''' counts as present.
    ''' </summary>
    Public Overloads Function Exists(ByVal key As String) As Boolean
        Return MyBase.Contains(key)
    End Function


    ''' <summary>
    ''' Returns Nothing for an unknown key, where a lookup by key would throw KeyNotFoundException,
    ''' so callers must check for Nothing. This method is the way to fetch an entry by string,
    ''' because FertigungsmengeGesamt is the class's default property and coll(text) reaches that
    ''' sum instead.
    ''' </summary>
    Public Overloads Function ItemByKey(ByVal key As String) As Entity.Grobplan.GrobplanAp
        If Me.Exists(key) = False Then
            Return Nothing
        End If
        Return MyBase.Item(key)
    End Function

    ''' <summary>
    ''' Returns the parent of the link the given record belongs to. A linked record yields the
    ''' record it points to through StuecklistenArtikelFa. An unlinked record yields itself when
    ''' some other record points to it. It yields Nothing when it neither points nor is pointed to,
    ''' so callers read Nothing as "no link at all". Records are compared by reference, not by key.
    ''' </summary>
    Public Function InitStuecklistenArtikelByElement(ByVal grobPlanApArtikelIntervallFaPslElement _
                                       As Entity.Grobplan.GrobplanApArtikelIntervallFa) _
                                       As Entity.Grobplan.GrobplanApArtikelIntervallFa

        Dim result As Entity.Grobplan.GrobplanApArtikelIntervallFa = Nothing

        ' An unlinked record may still be a parent, so every Fa record in the tree is scanned for
        ' one whose StuecklistenArtikelFa refers to it.
        If (grobPlanApArtikelIntervallFaPslElement.StuecklistenArtikelFa Is Nothing) Then
            Dim elementFound As Boolean = False
            For Each kwAp As Entity.Grobplan.GrobplanAp In Me
                For Each kwArtikel As Entity.Grobplan.GrobplanApArtikel In kwAp.GrobplanApArtikelCollection
                    For Each kwIntervall As Entity.Grobplan.GrobplanApArtikelIntervall In kwArtikel.GrobplanApArtikelIntervallCollection
                        For Each kwIntervallFa As Entity.Grobplan.GrobplanApArtikelIntervallFa In kwIntervall.GrobplanApArtikelIntervallFaCollection
                            If (kwIntervallFa.StuecklistenArtikelFa Is grobPlanApArtikelIntervallFaPslElement) Then
                                ' The result is the element itself, not the child that was found.
                                ' The flag then breaks out of all four loops, so the first match
                                ' ends the search.
                                result = grobPlanApArtikelIntervallFaPslElement
                                elementFound = True
                                Exit For
                            End If
                        Next
                        If (elementFound = True) Then
                            Exit For
                        End If
                    Next
                    If (elementFound = True) Then
                        Exit For
                    End If
                Next
                If (elementFound = True) Then
                    Exit For
                End If
            Next
        Else
            result = grobPlanApArtikelIntervallFaPslElement.StuecklistenArtikelFa
        End If

        Return result
    End Function

    ''' <summary>
    ''' Meant to run after a Fa record's quantity changed. It finds the parent through
    ''' InitStuecklistenArtikelByElement and sets the parent's AnzahlPaletten from the changed
    ''' quantity. It then recomputes the quantity of every record linked to that parent, and loads
    ''' each such record when the parent is eingelastet.
    ''' </summary>
    Public Sub RefreshStuecklistenArtikelInklElemente(ByVal grobPlanApArtikelIntervallFaPslElement As Entity.Grobplan.GrobplanApArtikelIntervallFa)
        Dim stuecklistenArtikelFa As Entity.Grobplan.GrobplanApArtikelIntervallFa = Me.InitStuecklistenArtikelByElement(grobPlanApArtikelIntervallFaPslElement)
        Dim stuecklistenArtikel As Entity.Grobplan.GrobplanApArtikel = Nothing
        Dim fertigungsmengeNeu As Decimal = 0
        ' Nothing means the record has no parent and no children, so there is nothing to
        ' propagate.
        If (stuecklistenArtikelFa Is Nothing) Then
            Exit Sub
        Else
        End If


        ' -------------------------------------------------------------------------
        stuecklistenArtikel = stuecklistenArtikelFa.Parent.Parent
        ' The starting value is the edited record's own quantity. The article reached through
        ' Parent.Parent of the parent supplies the MengenUmrechnung used below.
        fertigungsmengeNeu = grobPlanApArtikelIntervallFaPslElement.FertigungsmengeFaMengeneinheit

        ' Bei Behandlung "PSL" Fertigungsmenge durch Stückliste dividieren
        '   Anm.: die Fertigungsmengenänderung erfolgt genau umgekehrt!!!
        '           (= betr. Fa-Position * Stücklistenmenge des Unterartikels)
        If (stuecklistenArtikelFa IsNot grobPlanApArtikelIntervallFaPslElement) Then
            ' Turns a child's quantity back into the parent's: a child with 120 and
            ' StuecklistenMenge 4 gives 30. A StuecklistenMenge of 0 makes this Decimal division
            ' throw DivideByZeroException. When the element is the parent itself, its quantity is
            ' used unchanged.
            fertigungsmengeNeu = fertigungsmengeNeu / grobPlanApArtikelIntervallFaPslElement.StuecklistenMenge
        End If

        With stuecklistenArtikel.MengenUmrechnung

            Dim eingelastet As Boolean = False
            ' The pallet count below is computed from this converted value, so this conversion has
            ' to run first.
            fertigungsmengeNeu = .LagermengeToGrobplanMenge(fertigungsmengeNeu)

            'Umrechnung Lager > Grobplan
            stuecklistenArtikelFa.AnzahlPaletten = .LagermengeToGrobplanAnzahlPaletten(fertigungsmengeNeu)


            ' -------------------------------------------------------------------------
            ' ** andere Unterartikel mit gleichem Einzelartikel nachziehen
            ' -------------------------------------------------------------------------
            For Each kwAp As Entity.Grobplan.GrobplanAp In Me
                ' The whole tree is walked again, because the children of one parent can sit under
                ' any entry, article or interval.
                For Each kwArtikel As Entity.Grobplan.GrobplanApArtikel In kwAp.GrobplanApArtikelCollection
                    For Each kwIntervall As Entity.Grobplan.GrobplanApArtikelIntervall In kwArtikel.GrobplanApArtikelIntervallCollection
                        For Each kwIntervallFa As Entity.Grobplan.GrobplanApArtikelIntervallFa In kwIntervall.GrobplanApArtikelIntervallFaCollection

                            ' Only records pointing to this parent are touched. The edited child
                            ' is one of them and is recomputed as well. The parent is skipped,
                            ' since its own StuecklistenArtikelFa does not refer to itself.
                            If (kwIntervallFa.StuecklistenArtikelFa IsNot stuecklistenArtikelFa) Then
                                Continue For
                            End If

                            ' This uses the parent's current FertigungsmengeFaMengeneinheit, not
                            ' fertigungsmengeNeu. With a parent quantity of 30, a child with
                            ' StuecklistenMenge 2 gets 60.
                            kwIntervallFa.FertigungsmengeFaMengeneinheit = stuecklistenArtikelFa.FertigungsmengeFaMengeneinheit * kwIntervallFa.StuecklistenMenge

                            ' Children are only ever loaded here, never unloaded. When the parent
                            ' isn't eingelastet, each child keeps its current state.
                            If stuecklistenArtikelFa.IstEingelastet Then
                                kwIntervallFa.Einlasten()

                            End If

                        Next
                    Next
                Next
            Next
            ' -------------------------------------------------------------------------
        End With
    End Sub

    ''' <summary>
    ''' The key is read when an entry is added. Changing CollectionKey afterwards does not rekey the
    ''' entry unless ChangeItemKey is called.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As Entity.Grobplan.GrobplanAp) As String
        Return item.CollectionKey
    End Function

#End Region

#Region "weitere Eigenschaften"

    ''' <summary>
    ''' As the default property, this hides the base Item indexer, so coll(text) returns this sum.
    ''' It adds up each article's Fertigungsmenge over entries with AnzeigeGrobplan set whose
    ''' Arbeitsplatz equals the argument exactly. The result is 0 when nothing matches.
    ''' </summary>
    Default Public ReadOnly Property FertigungsmengeGesamt(ByVal arbeitsplatz As String) As Decimal
        Get
            Dim grobplanMenge As Decimal = 0
            For Each arbeitsplatzLacal As Entity.Grobplan.GrobplanAp In Me
                If arbeitsplatzLacal.AnzeigeGrobplan = False Then
                    Continue For
                End If
                If arbeitsplatzLacal.Arbeitsplatz <> arbeitsplatz Then
                    Continue For
                End If
                For Each apArtikel As Entity.Grobplan.GrobplanApArtikel In arbeitsplatzLacal.GrobplanApArtikelCollection
                    grobplanMenge += apArtikel.Fertigungsmenge
                Next
            Next
            Return grobplanMenge
        End Get
    End Property

    ''' <summary>
    ''' Uses the same filter as the workstation overload of FertigungsmengeGesamt, but sums
    ''' FertigungsmengeFaMengeneinheit.
    ''' </summary>
    Public ReadOnly Property FertigungsmengeFaMengeneinheitGesamt(ByVal arbeitsplatz As String) As Decimal
        Get
            Dim fertigungsmengeFaMengeneinheit As Decimal = 0
            For Each arbeitsplatzLacal As Entity.Grobplan.GrobplanAp In Me
                If arbeitsplatzLacal.AnzeigeGrobplan = False Then
                    Continue For
                End If
                If arbeitsplatzLacal.Arbeitsplatz <> arbeitsplatz Then
                    Continue For
                End If
                For Each apArtikel As Entity.Grobplan.GrobplanApArtikel In arbeitsplatzLacal.GrobplanApArtikelCollection
                    fertigungsmengeFaMengeneinheit += apArtikel.FertigungsmengeFaMengeneinheit
                Next
            Next
            Return fertigungsmengeFaMengeneinheit
        End Get
    End Property

    ''' <summary>
    ''' Filters on Verpackungslinie instead of Arbeitsplatz and sums interval-level values. An
    ''' interval counts only when its Intervall.Intervall equals the given date exactly, including
    ''' the time part.
    ''' </summary>
    Default Public ReadOnly Property FertigungsmengeGesamt(ByVal verpackungsLinie As String, ByVal intervall As Date) As Decimal
        Get
            Dim grobplanMenge As Decimal = 0
            For Each arbeitsplatzLacal As Entity.Grobplan.GrobplanAp In Me
                If arbeitsplatzLacal.AnzeigeGrobplan = False Then
                    Continue For
                End If
                If arbeitsplatzLacal.Verpackungslinie <> verpackungsLinie Then
                    Continue For
                End If
                For Each apArtikel As Entity.Grobplan.GrobplanApArtikel In arbeitsplatzLacal.GrobplanApArtikelCollection
                    For Each apArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall In apArtikel.GrobplanApArtikelIntervallCollection
                        If apArtikelIntervall.Intervall.Intervall <> intervall Then
                            Continue For
                        Else
                        End If
                        grobplanMenge += apArtikelIntervall.Fertigungsmenge
                    Next
                Next
            Next
            Return grobplanMenge
        End Get
    End Property

    ''' <summary>
    ''' This is the interval-level sum of FertigungsmengeFaMengeneinheit, with the same line and
    ''' exact-date filters as the overload above.
    ''' </summary>
    Public ReadOnly Property FertigungsmengeFaMengeneinheitGesamt(ByVal verpackungsLinie As String, ByVal intervall As DateTime) As Decimal
        Get
            Dim grobplanMenge As Decimal = 0
            For Each arbeitsplatzLacal As Entity.Grobplan.GrobplanAp In Me
                If arbeitsplatzLacal.AnzeigeGrobplan = False Then
                    Continue For
                End If
                If arbeitsplatzLacal.Verpackungslinie <> verpackungsLinie Then
                    Continue For
                End If
                For Each apArtikel As Entity.Grobplan.GrobplanApArtikel In arbeitsplatzLacal.GrobplanApArtikelCollection
                    For Each apArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall In apArtikel.GrobplanApArtikelIntervallCollection
                        If apArtikelIntervall.Intervall.Intervall <> intervall Then
                            Continue For
                        Else
                        End If
                        grobplanMenge += apArtikelIntervall.FertigungsmengeFaMengeneinheit
                    Next
                Next
            Next
            Return grobplanMenge
        End Get
    End Property


    ''' <summary>
    ''' Sums each article's Restmenge over shown entries of the given workstation.
    ''' </summary>
    Public ReadOnly Property RestmengeGesamt(ByVal arbeitsplatz As String) As Decimal
        Get
            Dim restMenge As Decimal = 0
            For Each arbeitsplatzLacal As Entity.Grobplan.GrobplanAp In Me
                If arbeitsplatzLacal.AnzeigeGrobplan = False Then
                    Continue For
                End If
                If arbeitsplatzLacal.Arbeitsplatz <> arbeitsplatz Then
                    Continue For
                End If
                For Each apArtikel As Entity.Grobplan.GrobplanApArtikel In arbeitsplatzLacal.GrobplanApArtikelCollection
                    restMenge += apArtikel.Restmenge
                Next
            Next
            Return restMenge
        End Get
    End Property

    ''' <summary>
    ''' Sums Restmenge per interval, using the same line and exact-date filters as the other
    ''' interval totals.
    ''' </summary>
    Public ReadOnly Property RestmengeGesamt(ByVal verpackungsLinie As String, ByVal intervall As Date) As Decimal
        Get
            Dim restMenge As Decimal = 0
            For Each arbeitsplatzLacal As Entity.Grobplan.GrobplanAp In Me
                If arbeitsplatzLacal.AnzeigeGrobplan = False Then
                    Continue For
                End If
                If arbeitsplatzLacal.Verpackungslinie <> verpackungsLinie Then
                    Continue For
                End If
                For Each apArtikel As Entity.Grobplan.GrobplanApArtikel In arbeitsplatzLacal.GrobplanApArtikelCollection
                    For Each apArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall In apArtikel.GrobplanApArtikelIntervallCollection
                        If apArtikelIntervall.Intervall.Intervall <> intervall Then
                            Continue For
                        Else
                        End If
                        restMenge += apArtikelIntervall.Restmenge
                    Next
                Next
            Next
            Return restMenge
        End Get
    End Property

    ''' <summary>
    ''' Sums each article's AnzahlPaletten over shown entries of the given workstation.
    ''' </summary>
    Public ReadOnly Property AnzahlPalettenGesamt(ByVal arbeitsplatz As String) As Decimal
        Get
            Dim anzahlPaletten As Decimal = 0
            For Each arbeitsplatzLacal As Entity.Grobplan.GrobplanAp In Me
                If arbeitsplatzLacal.AnzeigeGrobplan = False Then
                    Continue For
                End If
                If arbeitsplatzLacal.Arbeitsplatz <> arbeitsplatz Then
                    Continue For
                End If
                For Each apArtikel As Entity.Grobplan.GrobplanApArtikel In arbeitsplatzLacal.GrobplanApArtikelCollection
                    anzahlPaletten += apArtikel.AnzahlPaletten
                Next
            Next
            Return anzahlPaletten
        End Get
    End Property

    ''' <summary>
    ''' Sums AnzahlPaletten per interval for the given packaging line and exact date.
    ''' </summary>
    Public ReadOnly Property AnzahlPalettenGesamt(ByVal verpackungsLinie As String, ByVal intervall As Date) As Decimal
        Get
            Dim anzahlPaletten As Decimal = 0
            For Each arbeitsplatzLacal As Entity.Grobplan.GrobplanAp In Me
                If arbeitsplatzLacal.AnzeigeGrobplan = False Then
                    Continue For
                End If
                If arbeitsplatzLacal.Verpackungslinie <> verpackungsLinie Then
                    Continue For
                End If
                For Each apArtikel As Entity.Grobplan.GrobplanApArtikel In arbeitsplatzLacal.GrobplanApArtikelCollection
                    For Each apArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall In apArtikel.GrobplanApArtikelIntervallCollection
                        If apArtikelIntervall.Intervall.Intervall <> intervall Then
                            Continue For
                        Else
                        End If
                        anzahlPaletten += apArtikelIntervall.AnzahlPaletten
                    Next
                Next
            Next
            Return anzahlPaletten
        End Get
    End Property

    ''' <summary>
    ''' Returns the lowest FaBelId among records without a StuecklistenArtikelFa, starting from 0,
    ''' so the result is 0 unless a negative id exists: ids 5, -2 and -7 give -7. Linked child
    ''' records are left out. Unlike the totals, this also includes entries with AnzeigeGrobplan
    ''' False.
    ''' </summary>
    Public ReadOnly Property MaxNewFaBelID() As Integer
        Get
            Dim minID As Integer = 0
            For Each arbeitsplatz As Entity.Grobplan.GrobplanAp In Me
                For Each grobplanApArtikel As Entity.Grobplan.GrobplanApArtikel In arbeitsplatz.GrobplanApArtikelCollection
                    For Each grobplanApArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall In grobplanApArtikel.GrobplanApArtikelIntervallCollection
                        For Each grobplanApArtikelIntervallFa As Entity.Grobplan.GrobplanApArtikelIntervallFa In grobplanApArtikelIntervall.GrobplanApArtikelIntervallFaCollection
                            If grobplanApArtikelIntervallFa.StuecklistenArtikelFa Is Nothing AndAlso grobplanApArtikelIntervallFa.FaBelId < minID Then
                                minID = grobplanApArtikelIntervallFa.FaBelId
                            End If
                        Next
                    Next
                Next
            Next
            Return minID
        End Get
    End Property

    ''' <summary>
    ''' Returns True as soon as one Fa record under a shown entry is Dirty. Changes under entries
    ''' with AnzeigeGrobplan False are not reported.
    ''' </summary>
    Public ReadOnly Property Dirty() As Boolean
        Get
            For Each lArbeitsplatz As Entity.Grobplan.GrobplanAp In Me
                If lArbeitsplatz.AnzeigeGrobplan = False Then
                    Continue For
                End If
                For Each lArbeitsplatzArtikel As Entity.Grobplan.GrobplanApArtikel In lArbeitsplatz.GrobplanApArtikelCollection
                    For Each lArbeitsplatzArtikelIntervall As Entity.Grobplan.GrobplanApArtikelIntervall In lArbeitsplatzArtikel.GrobplanApArtikelIntervallCollection
                        For Each lArbeitsplatzArtikelIntervallFa As Entity.Grobplan.GrobplanApArtikelIntervallFa In lArbeitsplatzArtikelIntervall.GrobplanApArtikelIntervallFaCollection
                            If lArbeitsplatzArtikelIntervallFa.Dirty Then
                                Return True
                            End If
                        Next
                    Next
                Next
            Next
            Return False
        End Get
    End Property

#End Region

End Class
