' Represents one production order for an article in one planning interval: a saved order with a
' positive id, or a new one with a temporary id of 0 or below. Plan quantity, stock-unit quantity
' and pallet count are kept consistent, because setting any one of them derives the others. The
' derivation uses the conversion object of the owning article, reached through Parent.Parent. The
' public quantity setters and Einlasten set the Dirty flag, while the Friend setters do not. The
' constructor reads the article's parts-list type, and KapazitaetBenoetigt queries routing times
' on every read.
Option Explicit On
Option Strict On

Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

Namespace Entity.Grobplan


    Public Class GrobplanApArtikelIntervallFa

#Region "Felder"

        ''' <summary>
        ''' Set by the public Fertigungsmenge and AnzahlPaletten setters and by Einlasten; Friend
        ''' setters such as IstMenge and FertigungsmengeFaMengeneinheit leave it unchanged.
        ''' </summary>
        Private _dirty As Boolean

        Private _faBelId As Integer
        Private _stuecklistenArtikelFa As GrobplanApArtikelIntervallFa

        Private _fertigungsmenge As Decimal
        Private _fertigungsmengeFaMengeneinheit As Decimal
        Private _anzahlPaletten As Decimal
        ''' <summary>
        ''' Actual quantity converted to the plan unit; the IstMenge setter keeps it in step, and
        ''' Restmenge uses it.
        ''' </summary>
        Private _istMengeGewicht As Decimal
        Private _istMenge As Decimal

        Private _stuecklistenMenge As Decimal

        Private _stuecklistenTyp As Stuecklistentyp

        Private _reihenfolge As Integer
        Private _reihenfolgeNeu As Integer

        Private _sollstarttermin As Date

        Private _istBegonnen As Boolean
        Private _istBeendet As Boolean
        Private _istEingelastet As Boolean
        Private _collectionKey As String

        Private _farbeID As Integer

        Private _memo As String

        Private _parent As Grobplan.GrobplanApArtikelIntervall

        Private _istGesperrt As Boolean

#End Region

#Region "Konstruktoren"

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Needs the full parent chain of interval, article and work station, because it reads the
        ''' article's parts-list type at once. The ReadUnCommitted hint lets that read see rows
        ''' other transactions have not committed yet.
        ''' </summary>
        Public Sub New(ByVal faBelId As Integer, ByVal parent As GrobplanApArtikelIntervall)

            If parent Is Nothing Then Throw New ArgumentNullException("Grobplan Arbeitsplatz-Artikel-KW")

            _parent = parent
            _faBelId = faBelId

            Dim where As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", Parent.Parent.Parent.Man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(Parent.Parent.Artikelnummer))

            _stuecklistenTyp = CType(Parent.Parent.Parent.Man.MainDevice.GenericConnection.Lookup.GetInt16("StuecklistenTyp", "ELBELORArtikel WITH (ReadUnCommitted)", where), Stuecklistentyp)


        End Sub


#End Region

#Region "Properties"

        Public Property Dirty() As Boolean
            Get
                Return _dirty
            End Get
            Friend Set(ByVal value As Boolean)
                _dirty = value
            End Set
        End Property

        Public Property FaBelId() As Integer
            Get
                Return _faBelId
            End Get
            Friend Set(ByVal value As Integer)
                _faBelId = value
            End Set
        End Property

        Public Property StuecklistenArtikelFa() As GrobplanApArtikelIntervallFa
            Get
                Return _stuecklistenArtikelFa
            End Get
            Friend Set(ByVal value As GrobplanApArtikelIntervallFa)
                _stuecklistenArtikelFa = value
            End Set
        End Property

        Public Property Fertigungsmenge() As Decimal

            Get
                Return _fertigungsmenge
            End Get
            Set(ByVal value As Decimal)

                ' An equal value returns early, so a no-op assignment changes neither the flag nor
                ' the derived values.
                If (_fertigungsmenge = value) Then Exit Property

                If Not _dirty Then _dirty = True

                _fertigungsmenge = value

                ' The order matters here: the stock-unit quantity is derived first, and the pallet
                ' count is then computed from it.
                RefreshFertigungsmengeFaMengeneinheit(False)

                RefreshFertigungsmengeAnzahlPaletten()

            End Set
        End Property


        ''' <summary>
        ''' Friend setter that does not set Dirty and has no equality check; it always derives the
        ''' plan quantity and pallets again from the stock-unit value.
        ''' </summary>
        Public Property FertigungsmengeFaMengeneinheit() As Decimal
            Get
                Return _fertigungsmengeFaMengeneinheit
            End Get
            Friend Set(ByVal value As Decimal)

                _fertigungsmengeFaMengeneinheit = value

                RefreshFertigungsmenge()

                RefreshFertigungsmengeAnzahlPaletten()

            End Set
        End Property

        Public Property AnzahlPaletten() As Decimal
            Get
                Return _anzahlPaletten
            End Get
            Set(ByVal value As Decimal)

                ' Compares the unformatted value with the stored formatted one, so a value that
                ' differs only before FormatAnzahlPaletten still marks the order dirty.
                If (_anzahlPaletten = value) Then Exit Property

                If Not _dirty Then _dirty = True

                _anzahlPaletten = basTools.FormatAnzahlPaletten(value)

                ' Converts pallets to stock unit first, then stock unit to plan quantity; the
                ' pallet count itself is not recomputed.
                RefreshFertigungsmengeFaMengeneinheit(True)

                RefreshFertigungsmenge()

            End Set
        End Property

        Public Property IstMenge() As Decimal

            Get
                Return _istMenge
            End Get

            Friend Set(ByVal value As Decimal)
                _istMenge = value
                ' Requires the parent article's MengenUmrechnung; the converted value feeds
                ' Restmenge.
                _istMengeGewicht = Parent.Parent.MengenUmrechnung.LagermengeToGrobplanMenge(_istMenge)
            End Set

        End Property

        Public ReadOnly Property Restmenge() As Decimal
            Get
                ' Plan quantity minus converted actual quantity, for example 100 - 40 = 60; the
                ' result is negative once more was produced than planned.
                Return Fertigungsmenge - _istMengeGewicht
            End Get
        End Property

        Public Property StuecklistenMenge() As Decimal
            Get
                Return _stuecklistenMenge
            End Get
            Friend Set(ByVal value As Decimal)
                _stuecklistenMenge = value
            End Set
        End Property

        Public Property StuecklistenTyp() As Stuecklistentyp
            Get
                Return _stuecklistenTyp
            End Get
            Friend Set(ByVal value As Stuecklistentyp)
                _stuecklistenTyp = value
            End Set
        End Property


        Public Property Reihenfolge() As Integer
            Get
                Return _reihenfolge
            End Get
            Friend Set(ByVal value As Integer)
                _reihenfolge = value
            End Set
        End Property

        Public Property ReihenfolgeNeu() As Integer
            Get
                Return _reihenfolgeNeu
            End Get
            Set(ByVal value As Integer)
                _reihenfolgeNeu = value
            End Set
        End Property

        Public Property Sollstarttermin() As Date
            Get
                Return _sollstarttermin
            End Get
            Friend Set(ByVal value As Date)
                _sollstarttermin = value
            End Set
        End Property

        Public Property IstBegonnen() As Boolean
            Get
                Return _istBegonnen
            End Get
            Friend Set(ByVal value As Boolean)
                _istBegonnen = value
            End Set
        End Property

        Public Property IstBeendet() As Boolean
            Get
                Return _istBeendet
            End Get
            Friend Set(ByVal value As Boolean)
                _istBeendet = value
            End Set
        End Property

        Public Property IstEingelastet() As Boolean
            Get
                Return _istEingelastet
            End Get
            Friend Set(ByVal value As Boolean)
                _istEingelastet = value
            End Set
        End Property

        Public Property CollectionKey() As String

            Get
                If (String.IsNullOrEmpty(_collectionKey)) Then
                    ' Falls back to the order id as text the first time it is read. It is then
                    ' kept, so a later FaBelId change does not alter a key that was already read.
                    _collectionKey = _faBelId.ToString
                End If

                Return _collectionKey

            End Get
            Set(ByVal value As String)
                _collectionKey = value
            End Set

        End Property

        Public Property FarbeID() As Integer
            Get
                Return _farbeID
            End Get
            Friend Set(ByVal value As Integer)
                _farbeID = value
            End Set
        End Property

        Public Property Memo() As String
            Get
                Return _memo
            End Get
            Set(ByVal value As String)
                _memo = value
            End Set
        End Property

        ''' <summary>
        ''' Not cached: every read runs up to three database lookups.
        ''' </summary>
        Public ReadOnly Property KapazitaetBenoetigt() As Decimal
            Get
                Return Me.KapazitaetBenoetigtIntern
            End Get
        End Property

        Public ReadOnly Property Parent() As Grobplan.GrobplanApArtikelIntervall
            Get
                Return _parent
            End Get
        End Property

        Public Property IstGesperrt() As Boolean
            Get
                Return _istGesperrt
            End Get
            Friend Set(ByVal value As Boolean)
                _istGesperrt = value
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Books the order in and marks it dirty, so the booking counts as a pending change.
        ''' </summary>
        Public Sub Einlasten()
            If Not _dirty Then _dirty = True
            _istEingelastet = True
        End Sub

        Private Sub RefreshFertigungsmenge()
            _fertigungsmenge = Parent.Parent.MengenUmrechnung.LagermengeToGrobplanMenge(_fertigungsmengeFaMengeneinheit)
        End Sub

        ''' <summary>
        ''' The source is the pallet count when pallets were set, and the plan quantity otherwise.
        ''' </summary>
        Private Sub RefreshFertigungsmengeFaMengeneinheit(ByVal useAnzahlPaletten As Boolean)

            If (useAnzahlPaletten) Then
                _fertigungsmengeFaMengeneinheit = Parent.Parent.MengenUmrechnung.GrobplanAnzahlPalettenToLagermenge(_anzahlPaletten)
            Else
                _fertigungsmengeFaMengeneinheit = Parent.Parent.MengenUmrechnung.GrobplanmengeToLagerMenge(_fertigungsmenge)
            End If

        End Sub

        Private Sub RefreshFertigungsmengeAnzahlPaletten()
            _anzahlPaletten = basTools.FormatAnzahlPaletten(Parent.Parent.MengenUmrechnung.LagermengeToGrobplanAnzahlPaletten(_fertigungsmengeFaMengeneinheit))
        End Sub


        ''' <summary>
        ''' Capacity needed at the work station is per-unit time divided by the conversion factor,
        ''' times the stock-unit quantity, plus setup time. For example, Stueckzeit 2,
        ''' Umrechnungsfaktor 10, quantity 500 and Ruestzeit 30 give 2 / 10 * 500 + 30 = 130.
        ''' </summary>
        Private Function KapazitaetBenoetigtIntern() As Decimal

            Dim where As String
            Dim table As String

            ' Saved orders read the routing step from their own order positions; orders with id 0
            ' or below use the article's resource list. Both queries filter on resource type 'AG'
            ' and this work station.
            If (FaBelId > 0) Then
                table = "dbo.ELBELORPpsFaBelegePositionen"
                where = String.Format("Mandant = {0} AND BelID = {1} AND " & _
                                "RessourceTyp = 'AG' AND RessourceNummerAg = {2}", _
                                Me.Parent.Parent.Parent.Man.Id, _
                                Me.FaBelId, _
                                Renlarex.Core.Tools.SqlStrings.ToSqlString(Me.Parent.Parent.Parent.Arbeitsplatz))
            Else
                table = "dbo.ELBELORPpsRessourcenPositionen"
                where = String.Format( _
                    "Mandant = {0} AND Artikelnummer = {1} AND " & _
                    "RessourceTyp = 'AG' AND RessourceNummerAg = {2}", _
                    Me.Parent.Parent.Parent.Man.Id, _
                    Renlarex.Core.Tools.SqlStrings.ToSqlString(Me.Parent.Parent.Artikelnummer), _
                    Renlarex.Core.Tools.SqlStrings.ToSqlString(Me.Parent.Parent.Parent.Arbeitsplatz))
            End If

            Dim umrechnungsfaktor As Decimal = Me.Parent.Parent.Parent.Man.MainDevice.GenericConnection.Lookup. _
                                                GetDecimal("Umrechnungsfaktor", String.Format("{0} WITH (ReadUnCommitted)", table), where)

            ' A zero factor, as returned for a missing row, counts as 1, which also keeps the
            ' division below from dividing by zero.
            If umrechnungsfaktor = Decimal.Zero Then umrechnungsfaktor = Decimal.One

            Dim stueckzeit As Decimal = Me.Parent.Parent.Parent.Man.MainDevice.GenericConnection.Lookup. _
                                            GetDecimal("Stueckzeit", String.Format("{0} WITH (ReadUnCommitted)", table), where)

            ' Without a positive per-unit time the result is 0, and any setup time is ignored.
            If stueckzeit <= Decimal.Zero Then Return Decimal.Zero

            Dim ruestzeit As Decimal = Me.Parent.Parent.Parent.Man.MainDevice.GenericConnection.Lookup. _
                                            GetDecimal("Ruestzeit", String.Format("{0} WITH (ReadUnCommitted)", table), where)

            Dim kapazitaetBen As Decimal = stueckzeit / umrechnungsfaktor * FertigungsmengeFaMengeneinheit
            kapazitaetBen += ruestzeit

            Return kapazitaetBen

        End Function

#End Region

    End Class

End Namespace
