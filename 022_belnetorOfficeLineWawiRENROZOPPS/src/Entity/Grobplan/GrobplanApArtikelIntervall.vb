' Represents one article in one planning interval, either a day or a calendar week, and holds the
' production orders planned there plus a separate list of order shifts. Quantity and colour values
' are aggregated from the order collection on every read. The parent article supplies decimal
' places and unit conversion. New orders enter through AddNewFa, which assigns the next lower
' temporary id and optionally creates parts-list elements. The shift list is built from the
' unfinished orders on first request by GetGrobplanFaVerschiebungCollection, and
' SynchronizeFaVerschiebungen later replaces it order by order.
Option Explicit On
Option Strict On

Imports System.Text
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.DataAccess
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.OfficeLine.Pps.Ressourcenliste
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag.Entities

Namespace Entity.Grobplan


    Public Class GrobplanApArtikelIntervall

#Region "Felder"

        Private _parent As GrobplanApArtikel

        ''' <summary>
        ''' Built in the constructor from date and duration; it stays Nothing after the
        ''' parameterless constructor.
        ''' </summary>
        Private _intervall As GrobplanIntervall
        Private _memo As String
        ''' <summary>
        ''' Separates "not loaded yet" from a memo that was loaded or assigned as Nothing, so the
        ''' lookup runs at most once.
        ''' </summary>
        Private _memoGeladen As Boolean
        ''' <summary>
        ''' Date key; it is replaced by the interval date while it is not a valid date.
        ''' </summary>
        Private _collectionKey As Date

        Private _grobplanApArtikelIntervallFaCollection As GrobplanApArtikelIntervallFaCollection
        ''' <summary>
        ''' Shift entries for the orders of this interval; it can hold entries of several orders,
        ''' told apart by FaBelId.
        ''' </summary>
        Private _grobplanFaVerschiebungCollection As GrobplanFaVerschiebungCollection


#End Region

#Region "Konstruktoren"

        Public Sub New()

        End Sub

        Public Sub New(ByVal intervall As Date, _
                       ByVal intervallDauer As GrobplanEnum.GrobplanIntervallDauer, _
                       ByVal parent As GrobplanApArtikel)

            If parent Is Nothing Then Throw New ArgumentNullException("parent")

            _parent = parent

            _intervall = New GrobplanIntervall(intervall, intervallDauer)

        End Sub


#End Region

#Region "Properties"

        Public ReadOnly Property Parent() As GrobplanApArtikel
            Get
                Return _parent
            End Get
        End Property

#Region "Grobplan-Intervall + Memo"
        Public ReadOnly Property Intervall() As GrobplanIntervall
            Get
                Return _intervall
            End Get
        End Property

        ''' <summary>
        ''' First and last day come from the interval's week number read as a DIN 1355 calendar
        ''' week, for day-based intervals as well.
        ''' </summary>
        Public ReadOnly Property KalenderwocheDatumBeginn() As Date
            Get
                Return Renlarex.Core.Tools.CalendarWeekDIN1355.FromInt32(Me.Intervall.Kalenderwoche).FirstDayDate
            End Get
        End Property

        Public ReadOnly Property KalenderwocheDatumEnde() As Date
            Get
                Return Renlarex.Core.Tools.CalendarWeekDIN1355.FromInt32(Me.Intervall.Kalenderwoche).LastDayDate
            End Get
        End Property

        ''' <summary>
        ''' format KW 07 (25.02. - 03.03.)
        ''' </summary>
        Public ReadOnly Property KalenderwocheFormatted() As String
            Get

                Dim sb As New StringBuilder

                ' Takes the week number's text without its first four characters, so a value such
                ' as 202407 becomes 07.
                sb.AppendFormat(" {0} {1}", My.Resources.HeaderKalenderwoche, Me.Intervall.Kalenderwoche.ToString.Substring(4))
                sb.AppendFormat(" ({0}", Me.KalenderwocheDatumBeginn.ToString("dd.MM."))
                sb.AppendFormat(" - {0})", Me.KalenderwocheDatumEnde.ToString("dd.MM."))

                Return sb.ToString

            End Get
        End Property

        Public Property Memo() As String
            Get

                ' Looked up once, on the first read unless a value was assigned before. The lookup
                ' uses only the interval date, so every article in
                ' the same interval gets the same stored memo.
                If Not _memoGeladen Then
                    _memo = GrobplanDataProvider.LookupGrobplanMemo(Parent.Parent.Man, Me.Intervall.Intervall)
                    _memoGeladen = True
                End If

                Return _memo

            End Get
            Set(ByVal value As String)
                _memo = value
                _memoGeladen = True
            End Set
        End Property

#End Region

#Region "Mengen"

        ''' <summary>
        ''' Sum over this interval's orders, recomputed on each read; 0 when there are no orders.
        ''' </summary>
        Public ReadOnly Property Fertigungsmenge() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervallFa As GrobplanApArtikelIntervallFa In Me.GrobplanApArtikelIntervallFaCollection
                    mengeSum += apArtikelIntervallFa.Fertigungsmenge
                Next

                Return mengeSum

            End Get
        End Property

        Public ReadOnly Property Istmenge() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervallFa As GrobplanApArtikelIntervallFa In Me.GrobplanApArtikelIntervallFaCollection
                    mengeSum += apArtikelIntervallFa.IstMenge
                Next

                Return mengeSum

            End Get
        End Property

        Public ReadOnly Property Restmenge() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervallFa As GrobplanApArtikelIntervallFa In Me.GrobplanApArtikelIntervallFaCollection
                    mengeSum += apArtikelIntervallFa.Restmenge
                Next

                Return mengeSum

            End Get
        End Property

        Public ReadOnly Property AnzahlPaletten() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervallFa As GrobplanApArtikelIntervallFa In Me.GrobplanApArtikelIntervallFaCollection
                    mengeSum += apArtikelIntervallFa.AnzahlPaletten
                Next

                Return mengeSum

            End Get
        End Property

        Public ReadOnly Property FertigungsmengeFaMengeneinheit() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervallFa As GrobplanApArtikelIntervallFa In Me.GrobplanApArtikelIntervallFaCollection
                    mengeSum += apArtikelIntervallFa.FertigungsmengeFaMengeneinheit
                Next

                Return mengeSum

            End Get
        End Property

#End Region


        ''' <summary>
        ''' Highest FarbeID among the orders; for example, 3, 5, 2 gives 5. The search starts at 0,
        ''' so no orders or only negative ids give 0.
        ''' </summary>
        Public ReadOnly Property FarbeId() As Integer
            Get

                Dim maxFarbeId As Integer

                For Each apArtikelIntervallFa As GrobplanApArtikelIntervallFa In Me.GrobplanApArtikelIntervallFaCollection
                    If maxFarbeId <= apArtikelIntervallFa.FarbeID Then
                        maxFarbeId = apArtikelIntervallFa.FarbeID
                    End If
                Next

                Return maxFarbeId

            End Get
        End Property

        ''' <summary>
        ''' Lists each order as its id, or as "neu" for the negative temporary ids from AddNewFa.
        ''' The id is followed by its plan quantity rounded to the article's unit decimals, for
        ''' example "4711 (12,5), neu (3)", in the current culture's number format.
        ''' </summary>
        Public ReadOnly Property ToStringFaBelege() As String
            Get

                Dim sb As New StringBuilder

                For Each apArtikelIntervallFa As GrobplanApArtikelIntervallFa In Me.GrobplanApArtikelIntervallFaCollection

                    If sb.Length > 0 Then sb.Append(", ")

                    If (apArtikelIntervallFa.FaBelId < 0) Then
                        sb.Append("neu")
                    Else
                        sb.Append(apArtikelIntervallFa.FaBelId)
                    End If

                    Dim fmenge As Decimal = Math.Round(apArtikelIntervallFa.Fertigungsmenge, _
                                                       Me.Parent.MengeneinheitDezimalstellen)

                    sb.AppendFormat(" ({0})", fmenge.ToString(Globalization.CultureInfo.CurrentCulture))

                Next

                Return sb.ToString

            End Get
        End Property

        ''' <summary>
        ''' A Date cannot be Nothing, so an unset key is recognised through IsValidDate and replaced
        ''' by the interval date, which is then kept.
        ''' </summary>
        Public Property CollectionKey() As Date
            Get

                If Not Renlarex.Core.Tools.DateTimeHelper.IsValidDate(_collectionKey) Then
                    _collectionKey = _intervall.Intervall
                End If

                Return _collectionKey

            End Get
            Set(ByVal value As Date)
                _collectionKey = value
            End Set
        End Property

        Public ReadOnly Property GrobplanApArtikelIntervallFaCollection() As GrobplanApArtikelIntervallFaCollection
            Get

                If _grobplanApArtikelIntervallFaCollection Is Nothing Then _grobplanApArtikelIntervallFaCollection = New GrobplanApArtikelIntervallFaCollection

                Return _grobplanApArtikelIntervallFaCollection

            End Get
        End Property

        Public ReadOnly Property GrobplanFaVerschiebungCollection() As GrobplanFaVerschiebungCollection
            Get

                If _grobplanFaVerschiebungCollection Is Nothing Then _grobplanFaVerschiebungCollection = New GrobplanFaVerschiebungCollection

                Return _grobplanFaVerschiebungCollection

            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' The shift list is built only while it is empty. AddFaVerschiebungen skips finished
        ''' orders, so an interval with only finished orders builds again, and stays empty, on each
        ''' call. The entries for faBelId are returned in a new collection, and the stored list is
        ''' not changed here.
        ''' </summary>
        Public Function GetGrobplanFaVerschiebungCollection(ByVal faBelId As Integer) As GrobplanFaVerschiebungCollection

            If Me.GrobplanFaVerschiebungCollection.Count = 0 Then
                AddFaVerschiebungen()
            End If

            Dim faVerschiebungen As New GrobplanFaVerschiebungCollection

            ' Reading the field directly works because the property call above has already created
            ' the collection.
            For Each faVerschiebung As GrobplanFaVerschiebung In _grobplanFaVerschiebungCollection
                If Not faVerschiebung.FaBelId = faBelId Then Continue For
                faVerschiebungen.Add(faVerschiebung)
            Next

            Return faVerschiebungen

        End Function


        Public Function AddNewFa(ByVal menge As Decimal, ByVal sollstarttermin As Date, ByVal einlasten As Boolean, ByVal modusMengenAenderung As GrobplanEnum.abaModusMengenAenderung, _
                                 ByVal kalenderwochen As GrobplanIntervallCollection, _
                                 ByVal grobplanApCollection As GrobplanApCollection, _
                                 ByVal mitStuecklistenElemente As Boolean) As GrobplanApArtikelIntervallFa


            ' A new order's id is one below the collection's MaxNewFaBelID; for example, -3 gives
            ' -4. Negative ids are shown as "neu" and make KapazitaetBenoetigt read the resource
            ' list instead of order positions.
            Dim neueFaBelId As Integer = grobplanApCollection.MaxNewFaBelID - 1

            Dim neuesFa As New GrobplanApArtikelIntervallFa(neueFaBelId, Me)
            ' Only these two modes set a quantity, and the setters derive the other two quantities
            ' from it. Any other mode leaves all quantities at 0.
            If modusMengenAenderung = GrobplanEnum.abaModusMengenAenderung.Fertigungsmenge Then
                neuesFa.Fertigungsmenge = menge
            ElseIf modusMengenAenderung = GrobplanEnum.abaModusMengenAenderung.AnzahlPaletten Then
                neuesFa.AnzahlPaletten = menge
            End If
            neuesFa.IstEingelastet = einlasten
            neuesFa.Sollstarttermin = sollstarttermin
            ' The default colour is the property manager value with that fixed id, converted to
            ' Int32.
            neuesFa.FarbeID = Renlarex.Core.Tools.ConversionHelper.ToInt32(Parent.Parent.Man.PropertyManager.GetValue(250207823))

            ' StuecklistenTyp was read from the article table by the order's constructor. Elements
            ' are created only for production parts lists and only when mitStuecklistenElemente is
            ' set.
            If neuesFa.StuecklistenTyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Produktionsstückliste And mitStuecklistenElemente Then
                ' #############################
                ' Stücklistenelemente anlegen
                GrobplanDataProvider.AddElementePsl(neuesFa, kalenderwochen, grobplanApCollection)
                ' #############################
            End If

            ' The order is added after its elements were created, so it shows up in this
            ' interval's sums and text only from here on.
            Me.GrobplanApArtikelIntervallFaCollection.Add(neuesFa)

            Return neuesFa

        End Function

        ''' <summary>
        ''' Replaces all stored shifts of one order with the given ones. The order id is taken from
        ''' the first given entry, so all given entries must share it. An empty collection removes
        ''' the entries with FaBelId 0 and adds nothing.
        ''' </summary>
        Public Sub SynchronizeFaVerschiebungen(ByVal grobplanFaVerschiebungen As GrobplanFaVerschiebungCollection)

            Dim faBelId As Integer = 0

            If grobplanFaVerschiebungen.Count > 0 Then
                faBelId = grobplanFaVerschiebungen(0).FaBelId
            End If

            ' Iterates backwards so that RemoveAt does not move entries that have not been visited
            ' yet.
            For index As Integer = Me.GrobplanFaVerschiebungCollection.Count - 1 To 0 Step -1

                Dim faVerschiebung As GrobplanFaVerschiebung = Me.GrobplanFaVerschiebungCollection(index)

                If faVerschiebung.FaBelId = faBelId Then
                    Me.GrobplanFaVerschiebungCollection.RemoveAt(index)
                End If

            Next


            For Each faVerschiebung As GrobplanFaVerschiebung In grobplanFaVerschiebungen

                faVerschiebung.Id = 0
                faVerschiebung.CollectionKey = String.Empty

                Me.GrobplanFaVerschiebungCollection.Add(faVerschiebung)

            Next

        End Sub


        ''' <summary>
        ''' Creates one shift entry per unfinished order, carrying its id, actual quantity, colour,
        ''' stock-unit quantity and this interval. Each entry is marked not dirty, so entries built
        ''' from the current state do not count as changes.
        ''' </summary>
        Private Sub AddFaVerschiebungen()

            For Each apArtikelIntervallFa As GrobplanApArtikelIntervallFa In Me.GrobplanApArtikelIntervallFaCollection
                With apArtikelIntervallFa

                    If .IstBeendet Then Continue For

                    Dim faVerschiebung As New GrobplanFaVerschiebung(.FaBelId, _
                                                                     .IstMenge, _
                                                                     False, _
                                                                     .Parent)
                    faVerschiebung.SetIntervall(Me.Intervall)
                    faVerschiebung.FarbeId = .FarbeID
                    faVerschiebung.FertigungsmengeFaMengeneinheit = .FertigungsmengeFaMengeneinheit

                    faVerschiebung.Dirty = False

                    _grobplanFaVerschiebungCollection.Add(faVerschiebung)

                End With
            Next

        End Sub

#End Region

    End Class

End Namespace
