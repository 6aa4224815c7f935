' Models the rough plan of one Arbeitsplatz for a Mandant and totals the quantities of its
' articles, either per Artikelnummer or per interval date. It owns a GrobplanApArtikelCollection
' that is created on first use; each article holds interval entries, and each interval holds FA
' entries with their needed capacity. Every total walks this tree on each call, so it reflects the
' current contents, while the matchcode and collection key are cached once read. Free capacity is
' the total read through GrobplanDataProvider minus the summed needed capacity, and
' FertigungsmengeGesamtFarbe turns its sign into a colour value.
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.DataAccess
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data.Entities.Enums.ELBELORPps
Imports Renlarex.OfficeLine.Data.Entities.Enums

Namespace Entity.Grobplan

  Public Class GrobplanAp

#Region "Member"

    ''' <summary>
    ''' Set only by the two-argument constructor; the parameterless one leaves it Nothing, so
    ''' reading ArbeitsplatzMatchcode then fails with a null reference.
    ''' </summary>
    Private _man As Mandant
    Private _arbeitsplatz As String
    ''' <summary>
    ''' Cache for ArbeitsplatzMatchcode; an empty lookup result leaves it empty, so the query runs
    ''' again on the next read.
    ''' </summary>
    Private _arbeitsplatzMatchcode As String

    Private _anzeigeGrobplan As Boolean
    Private _anzeigeGrundproduktion As Boolean
    Private _verpackungslinie As String

    Private _collectionKey As String
    Private _grobplanApArtikelCollection As GrobplanApArtikelCollection

#End Region

#Region "Constructor"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Throws ArgumentNullException for a missing Mandant; arbeitsplatz is stored as given, even
    ''' Nothing or empty.
    ''' </summary>
    Public Sub New(ByVal man As Mandant, ByVal arbeitsplatz As String)

      If man Is Nothing Then
        Throw New ArgumentNullException(NameOf(man))
      End If

      _man = man
      _arbeitsplatz = arbeitsplatz

    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Man() As Mandant
      Get
        Return _man
      End Get
    End Property

    Public ReadOnly Property Arbeitsplatz() As String
      Get
        Return _arbeitsplatz
      End Get
    End Property

    Public ReadOnly Property ArbeitsplatzMatchcode() As String
      Get
        If String.IsNullOrEmpty(_arbeitsplatzMatchcode) Then
          ' Only the Arbeitsplatz is quoted through ToSqlString; Man.Id goes in as String.Format
          ' renders it.
          Dim where As String = String.Format("Mandant = {0} AND Arbeitsplatznummer = {1}", Man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(Arbeitsplatz))
          ' Reads the Matchcode column of the matching row with a ReadUnCommitted table hint, so
          ' the read does not wait on locks and may see uncommitted data.
          _arbeitsplatzMatchcode = Man.MainDevice.GenericConnection.Lookup.GetString("Matchcode", "dbo.ELBELORPpsArbeitsplaetze WITH (ReadUnCommitted)", where)
        End If
        Return _arbeitsplatzMatchcode
      End Get
    End Property

    ''' <summary>
    ''' The setter is Friend, so only code in this assembly assigns the display flags and the
    ''' Verpackungslinie.
    ''' </summary>
    Public Property AnzeigeGrobplan() As Boolean
      Get
        Return _anzeigeGrobplan
      End Get
      Friend Set(ByVal value As Boolean)
        _anzeigeGrobplan = value
      End Set
    End Property

    Public Property AnzeigeGrundproduktion() As Boolean
      Get
        Return _anzeigeGrundproduktion
      End Get
      Friend Set(ByVal value As Boolean)
        _anzeigeGrundproduktion = value
      End Set
    End Property

    Public Property Verpackungslinie() As String
      Get
        Return _verpackungslinie
      End Get
      Friend Set(ByVal value As String)
        _verpackungslinie = value
      End Set
    End Property

    Public Property CollectionKey() As String
      Get
        ' An empty or Nothing key falls back to the Arbeitsplatz, and assigning Nothing or an
        ' empty string later brings that fallback back.
        If String.IsNullOrEmpty(_collectionKey) Then
          _collectionKey = _arbeitsplatz
        End If
        Return _collectionKey
      End Get
      Set(ByVal value As String)
        _collectionKey = value
      End Set
    End Property

    Public ReadOnly Property GrobplanApArtikelCollection() As GrobplanApArtikelCollection
      Get
        ' Created on first access, so the totals never meet Nothing; an Arbeitsplatz without
        ' articles sums to 0.
        If _grobplanApArtikelCollection Is Nothing Then
          _grobplanApArtikelCollection = New GrobplanApArtikelCollection
        End If
        Return _grobplanApArtikelCollection
      End Get
    End Property

    ''' <summary>
    ''' Default property, so ap("A100") yields this total. Sums Fertigungsmenge over every entry
    ''' with that Artikelnummer, because the collection can hold one entry per Auspraegung (see
    ''' MakeKey); entries of 100 and 50 give 150, and no match gives 0.
    ''' </summary>
    Default Public ReadOnly Property FertigungsmengeGesamt(ByVal artikelnummer As String) As Decimal
      Get
        Dim result As New Decimal

        For Each item In GrobplanApArtikelCollection
          If Not item.Artikelnummer = artikelnummer Then
            Continue For
          End If
          result += item.Fertigungsmenge
        Next

        Return result
      End Get
    End Property

    ''' <summary>
    ''' Same filter as the Artikelnummer overload above but summing Istmenge; the Restmenge,
    ''' AnzahlPaletten and FA-unit overloads below follow the same pattern.
    ''' </summary>
    Public ReadOnly Property IstmengeGesamt(ByVal artikelnummer As String) As Decimal
      Get
        Dim result As New Decimal

        For Each item In GrobplanApArtikelCollection
          If Not item.Artikelnummer = artikelnummer Then
            Continue For
          End If
          result += item.Istmenge
        Next

        Return result
      End Get
    End Property

    Public ReadOnly Property RestmengeGesamt(ByVal artikelnummer As String) As Decimal
      Get
        Dim result As New Decimal

        For Each item In GrobplanApArtikelCollection
          If Not item.Artikelnummer = artikelnummer Then
            Continue For
          End If
          result += item.Restmenge
        Next

        Return result
      End Get
    End Property

    Public ReadOnly Property AnzahlPalettenGesamt(ByVal artikelnummer As String) As Decimal
      Get
        Dim result As New Decimal

        For Each item In GrobplanApArtikelCollection
          If Not item.Artikelnummer = artikelnummer Then
            Continue For
          End If
          result += item.AnzahlPaletten
        Next

        Return result
      End Get
    End Property

    Public ReadOnly Property FertigungsmengeFaMengeneinheitGesamt(ByVal artikelnummer As String) As Decimal
      Get
        Dim result As New Decimal

        For Each item In GrobplanApArtikelCollection
          If Not item.Artikelnummer = artikelnummer Then
            Continue For
          End If
          result += item.FertigungsmengeFaMengeneinheit
        Next

        Return result
      End Get
    End Property

    ''' <summary>
    ''' The Date overloads walk every article's intervals and add only those whose Intervall date
    ''' equals the argument exactly, time of day included, so the sum is the load of the whole
    ''' Arbeitsplatz in that interval.
    ''' </summary>
    Public ReadOnly Property FertigungsmengeFaMengeneinheitGesamt(ByVal intervall As Date) As Decimal
      Get
        Dim result As New Decimal

        For Each apArtikel In GrobplanApArtikelCollection
          For Each intervallArtikel In apArtikel.GrobplanApArtikelIntervallCollection
            If Not intervallArtikel.Intervall.Intervall = intervall Then
              Continue For
            End If
            result += intervallArtikel.FertigungsmengeFaMengeneinheit
          Next
        Next

        Return result
      End Get
    End Property

    ''' <summary>
    ''' Second Default overload: ap(someDate) resolves here by argument type, while ap("A100") goes
    ''' to the String overload.
    ''' </summary>
    Default Public ReadOnly Property FertigungsmengeGesamt(ByVal intervall As Date) As Decimal
      Get
        Dim result As New Decimal

        For Each apArtikel In GrobplanApArtikelCollection
          For Each intervallArtikel In apArtikel.GrobplanApArtikelIntervallCollection
            If Not intervallArtikel.Intervall.Intervall = intervall Then
              Continue For
            End If
            result += intervallArtikel.Fertigungsmenge
          Next
        Next

        Return result
      End Get
    End Property

    Public ReadOnly Property IstmengeGesamt(ByVal intervall As Date) As Decimal
      Get
        Dim result As New Decimal

        For Each apArtikel In GrobplanApArtikelCollection
          For Each intervallArtikel In apArtikel.GrobplanApArtikelIntervallCollection
            If Not intervallArtikel.Intervall.Intervall = intervall Then
              Continue For
            End If
            result += intervallArtikel.Istmenge
          Next
        Next

        Return result
      End Get
    End Property

    Public ReadOnly Property RestmengeGesamt(ByVal intervall As Date) As Decimal
      Get
        Dim result As New Decimal

        For Each apArtikel In GrobplanApArtikelCollection
          For Each intervallArtikel In apArtikel.GrobplanApArtikelIntervallCollection
            If Not intervallArtikel.Intervall.Intervall = intervall Then
              Continue For
            End If
            result += intervallArtikel.Restmenge
          Next
        Next

        Return result
      End Get
    End Property

    Public ReadOnly Property AnzahlPalettenGesamt(ByVal intervall As Date) As Decimal
      Get
        Dim result As New Decimal

        For Each apArtikel In GrobplanApArtikelCollection
          For Each intervallArtikel In apArtikel.GrobplanApArtikelIntervallCollection
            If Not intervallArtikel.Intervall.Intervall = intervall Then
              Continue For
            End If
            result += intervallArtikel.AnzahlPaletten
          Next
        Next

        Return result
      End Get
    End Property

    ''' <summary>
    ''' Returns 255, the value RGB(255, 0, 0) gives (red), when needed capacity exceeds the total,
    ''' otherwise RGB(0, 0, 0) = 0 (black); 40 available and 45 needed give -5 and so red, while
    ''' exactly zero free stays black.
    ''' </summary>
    Public Function FertigungsmengeGesamtFarbe(ByVal intervall As Date, ByVal intervallDauer As GrobplanEnum.GrobplanIntervallDauer) As Integer

      Dim result As Integer? = Nothing
      Dim value As Decimal = FertigungsmengeGesamt(intervall)

      Dim kapaZeitFrei As Decimal = GetKapazitaetZeitFrei(intervall, intervallDauer)
      If kapaZeitFrei < 0 Then
        result = 255
      Else
        result = RGB(0, 0, 0)
      End If

      Return result.Value

    End Function

    Public Function GetKapazitaetZeitFrei(ByVal intervall As Date, ByVal intervallDauer As GrobplanEnum.GrobplanIntervallDauer) As Decimal
      Return GetKapazitaetZeitFreiIntern(intervall, intervallDauer)
    End Function

    ''' <summary>
    ''' Read anew through GrobplanDataProvider on every call.
    ''' </summary>
    Public Function GetGesamtKapazitaet(ByVal intervall As Date, ByVal intervallDauer As GrobplanEnum.GrobplanIntervallDauer) As Decimal
      Return GrobplanDataProvider.ReadGesamtKapazitaet(Man, Arbeitsplatz, intervall, intervallDauer)
    End Function

    ''' <summary>
    ''' Adds KapazitaetBenoetigt of all FA entries in every article interval dated exactly
    ''' intervall, then subtracts that from GetGesamtKapazitaet; a negative result means overload,
    ''' and with no matching entries the full total is returned.
    ''' </summary>
    Private Function GetKapazitaetZeitFreiIntern(ByVal intervall As Date, ByVal intervallDauer As GrobplanEnum.GrobplanIntervallDauer) As Decimal

      Dim result As New Decimal
      Dim kapaBenoetigt As New Decimal

      For Each apArtikel In GrobplanApArtikelCollection
        For Each iv In apArtikel.GrobplanApArtikelIntervallCollection

          If Not iv.Intervall.Intervall = intervall Then
            Continue For
          End If

          For Each item In iv.GrobplanApArtikelIntervallFaCollection
            kapaBenoetigt += item.KapazitaetBenoetigt
          Next

        Next
      Next

      result = GetGesamtKapazitaet(intervall, intervallDauer) - kapaBenoetigt
      Return result
    End Function

#End Region

  End Class

End Namespace
