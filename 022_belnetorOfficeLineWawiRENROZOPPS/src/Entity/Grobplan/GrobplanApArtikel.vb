' Represents one article, identified by article number and characteristic id, planned on a
' rough-planning work station. It owns one GrobplanApArtikelIntervall per planning interval, and
' each interval in turn holds the production orders planned there. The constructor with arguments
' requires the parent work station and immediately reads the article's match code and variant text
' through the parent's Man. That is why Parent must be assigned before ReadArtikeldaten runs. All
' quantity properties are recomputed on each read by summing the interval collection, which sums
' its orders, so no cached totals need invalidating. The conversion object and the collection key
' are built lazily on first read and then kept.
Option Explicit On
Option Strict On

Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Helper

Namespace Entity.Grobplan


    Public Class GrobplanApArtikel


#Region "Fields"

        ''' <summary>
        ''' Owning work station; its Man supplies the client id, the database connection and the
        ''' Wawi methods used for every lookup here, and it stays Nothing after the parameterless
        ''' constructor.
        ''' </summary>
        Private _parent As Grobplan.GrobplanAp

        Private _auspraegungId As Integer
        Private _artikelnummer As String

        Private _artikelnummerMatchcode As String
        Private _artikelvariante As String
        Private _lagermengeneinheit As String

        ''' <summary>
        ''' Cached after the first read of MengenUmrechnung; the orders of every interval use it for
        ''' all conversions between plan quantity, stock quantity and pallets.
        ''' </summary>
        Private _mengenUmrechnung As Helper.MengenUmrechnung
        Private _dezimalstellenLager As Short

        Private _mengeneinheitDezimalstellen As Short


        Private _losgroesseMinimum As Decimal
        Private _losgroesseMaximum As Decimal


        ''' <summary>
        ''' Cached key for GrobplanApArtikelCollection, derived from article number and
        ''' characteristic id while it is empty.
        ''' </summary>
        Private _collectionKey As String


        Private _grobplanApArtikelIntervallCollection As GrobplanApArtikelIntervallCollection

#End Region

        ''' <summary>
        ''' Leaves Parent Nothing and reads no article data, so match code and variant stay Nothing
        ''' and MengenUmrechnung returns Nothing unless it is assigned.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal artikelnummer As String, _
                       ByVal auspraegungId As Integer, _
                       ByVal parent As Grobplan.GrobplanAp)

            If (parent Is Nothing) Then Throw New ArgumentNullException("Grobplan-Arbeitsplatz")

            _parent = parent
            _artikelnummer = artikelnummer
            _auspraegungId = auspraegungId
            ' Runs last because it reads Parent.Man as well as the article number and
            ' characteristic id assigned just above.
            ReadArtikeldaten()

        End Sub

#Region "Properties"

        Public ReadOnly Property Parent() As Grobplan.GrobplanAp
            Get
                Return _parent
            End Get
        End Property


        Public Property AuspraegungId() As Integer
            Get
                Return _auspraegungId
            End Get
            Friend Set(ByVal value As Integer)
                _auspraegungId = value
            End Set
        End Property

        Public Property Artikelnummer() As String
            Get
                Return _artikelnummer
            End Get
            Friend Set(ByVal value As String)
                _artikelnummer = value
            End Set
        End Property

        Public ReadOnly Property ArtikelnummerMatchcode() As String
            Get
                Return _artikelnummerMatchcode
            End Get
        End Property

        Public ReadOnly Property Artikelvariante() As String
            Get
                Return _artikelvariante
            End Get
        End Property

        ''' <summary>
        ''' Recomputed on every read: the sum over all intervals, each of which sums its own orders;
        ''' an article without intervals yields 0.
        ''' </summary>
        Public ReadOnly Property Fertigungsmenge() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervall As GrobplanApArtikelIntervall In Me.GrobplanApArtikelIntervallCollection
                    mengeSum += apArtikelIntervall.Fertigungsmenge
                Next

                Return mengeSum

            End Get
        End Property

        Public ReadOnly Property Istmenge() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervall As GrobplanApArtikelIntervall In Me.GrobplanApArtikelIntervallCollection
                    mengeSum += apArtikelIntervall.Istmenge
                Next

                Return mengeSum

            End Get
        End Property


        ''' <summary>
        ''' Each interval's Restmenge is plan quantity minus the converted actual quantity, so this
        ''' total can turn negative when more was produced than planned.
        ''' </summary>
        Public ReadOnly Property Restmenge() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervall As GrobplanApArtikelIntervall In Me.GrobplanApArtikelIntervallCollection
                    mengeSum += apArtikelIntervall.Restmenge
                Next

                Return mengeSum

            End Get
        End Property

        Public ReadOnly Property AnzahlPaletten() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervall As GrobplanApArtikelIntervall In Me.GrobplanApArtikelIntervallCollection
                    mengeSum += apArtikelIntervall.AnzahlPaletten
                Next

                Return mengeSum

            End Get
        End Property

        Public ReadOnly Property FertigungsmengeFaMengeneinheit() As Decimal
            Get

                Dim mengeSum As Decimal = 0D

                For Each apArtikelIntervall As GrobplanApArtikelIntervall In Me.GrobplanApArtikelIntervallCollection
                    mengeSum += apArtikelIntervall.FertigungsmengeFaMengeneinheit
                Next

                Return mengeSum

            End Get
        End Property

        Public Property Lagermengeneinheit() As String
            Get
                Return _lagermengeneinheit
            End Get
            Friend Set(ByVal value As String)
                _lagermengeneinheit = value
            End Set
        End Property

        Public Property MengenUmrechnung() As Helper.MengenUmrechnung
            Get

                ' The conversion is looked up only once a parent exists, through a helper bound to
                ' the parent's Man, for this article and characteristic. The result is cached, so
                ' later reads do not query again; instances without a parent simply get Nothing
                ' here.
                If (_mengenUmrechnung Is Nothing AndAlso Parent IsNot Nothing) Then
                    Dim umrechnungsHelper As New Helper.MengenHelper(Parent.Man)
                    _mengenUmrechnung = umrechnungsHelper.GetMengenUmrechnung(Me.Artikelnummer, Me.AuspraegungId)
                End If

                Return _mengenUmrechnung

            End Get
            Friend Set(ByVal value As Helper.MengenUmrechnung)
                _mengenUmrechnung = value
            End Set
        End Property

        Public Property DezimalstellenLager() As Short
            Get
                Return _dezimalstellenLager
            End Get
            Friend Set(ByVal value As Short)
                _dezimalstellenLager = value
            End Set
        End Property

        Public Property MengeneinheitDezimalstellen() As Short
            Get
                Return _mengeneinheitDezimalstellen
            End Get
            Friend Set(ByVal value As Short)
                _mengeneinheitDezimalstellen = value
            End Set
        End Property

        Public Property LosgroesseMinimum() As Decimal
            Get
                Return _losgroesseMinimum
            End Get
            Friend Set(ByVal value As Decimal)
                _losgroesseMinimum = value
            End Set
        End Property

        Public Property LosgroesseMaximum() As Decimal
            Get
                Return _losgroesseMaximum
            End Get
            Friend Set(ByVal value As Decimal)
                _losgroesseMaximum = value
            End Set
        End Property

        ''' <summary>
        ''' Joins the order lists of all intervals into one text such as "KW x: 4711 (10), neu (5);
        ''' Tag y: 4712 (3)". Intervals whose order list is empty are skipped completely, together
        ''' with their separator.
        ''' </summary>
        Public ReadOnly Property ToStringKalenderwochenFaBelege() As String
            Get

                Dim sb As New System.Text.StringBuilder

                For Each apArtikelIntervall As GrobplanApArtikelIntervall In Me.GrobplanApArtikelIntervallCollection

                    ' Get Key for intervall
                    Dim ArtikelIntervallKey As String = String.Empty

                    ' Day-based intervals are labelled with their date text; every other duration
                    ' is labelled with the calendar week number.
                    If apArtikelIntervall.Intervall.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
                        ArtikelIntervallKey = String.Format("Tag {0}:", apArtikelIntervall.Intervall.IntervallToString(False))
                    Else
                        ArtikelIntervallKey = String.Format("KW {0}:", apArtikelIntervall.Intervall.Kalenderwoche)
                    End If

                    Dim intervallFertigungsAuftraege As String = apArtikelIntervall.ToStringFaBelege

                    If intervallFertigungsAuftraege.Length > 0 Then

                        ' The separator is written only between entries, so the result never
                        ' starts with "; ", and it is empty when no interval has orders.
                        If sb.Length > 0 Then
                            sb.Append("; ")
                        End If

                        sb.AppendFormat("{0} {1}", ArtikelIntervallKey, intervallFertigungsAuftraege)

                    End If


                Next

                Return sb.ToString

            End Get
        End Property

        Public Property CollectionKey() As String
            Get

                ' Assigning Nothing or an empty string makes the next read recompute the key. A
                ' key that was already computed does not follow later changes to Artikelnummer or
                ' AuspraegungId.
                If (String.IsNullOrEmpty(_collectionKey)) Then
                    _collectionKey = GrobplanApArtikelCollection.MakeKey(_artikelnummer, _auspraegungId)
                End If

                Return _collectionKey

            End Get
            Set(ByVal value As String)
                _collectionKey = value
            End Set
        End Property

        Public ReadOnly Property GrobplanApArtikelIntervallCollection() As GrobplanApArtikelIntervallCollection
            Get

                ' Created on first access so that the sums and the text above work on an empty
                ' collection.
                If _grobplanApArtikelIntervallCollection Is Nothing Then _grobplanApArtikelIntervallCollection = New GrobplanApArtikelIntervallCollection

                Return _grobplanApArtikelIntervallCollection

            End Get
        End Property


#End Region

#Region "Methods"

        ''' <summary>
        ''' Fills the two read-only texts. The match code comes from the article table, filtered by
        ''' client id and the quoted article number; the short variant text comes for this
        ''' characteristic.
        ''' </summary>
        Private Sub ReadArtikeldaten()

            '#################################
            ' Artikel Matchcode
            Const ArtikelTable As String = "ELBELORArtikel"

            Dim artikelWhere As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", Parent.Man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(Me.Artikelnummer))

            Me._artikelnummerMatchcode = Parent.Man.MainDevice.GenericConnection.Lookup.GetString("Matchcode", ArtikelTable, artikelWhere)

            ' Artikel Varianten-Text
            Me._artikelvariante = Parent.Man.WawiMethods.GetArtikelVariantenText(Me.AuspraegungId, Renlarex.OfficeLine.Engine.ArtikelVariantenTextType.Kurztext, Me.Artikelnummer)


        End Sub


#End Region

    End Class

End Namespace
