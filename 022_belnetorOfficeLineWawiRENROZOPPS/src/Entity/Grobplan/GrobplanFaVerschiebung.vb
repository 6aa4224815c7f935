' Holds one production order (FaBelId) placed in a rough-plan interval, with its planned quantity
' kept in three coupled forms: Grobplan unit, FA quantity unit and pallets. Setting
' Fertigungsmenge or AnzahlPaletten recomputes the other forms through the grandparent's
' MengenUmrechnung, with the FA-unit quantity as the pivot, and marks the object Dirty, as
' SetIntervall does too. A parent from the constructor is needed before any quantity is set, and
' an interval from SetIntervall before Sollstarttermin or ToString is read.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data.Entities.Enums.ELBELORPps
Imports Renlarex.OfficeLine.Data.Entities.Enums
Namespace Entity.Grobplan

  Public Class GrobplanFaVerschiebung


#Region "Member"

    ''' <summary>
    ''' Becomes true on the first change through the public quantity setters or SetIntervall; the
    ''' Friend FertigungsmengeFaMengeneinheit setter leaves it unchanged.
    ''' </summary>
    Private _dirty As Boolean

    Private _id As Integer
    Private _parent As GrobplanApArtikelIntervall

    Private _faBelId As Integer

    Private _intervall As GrobplanIntervall

    Private _fertigungsmenge As Decimal
    Private _anzahlPaletten As Decimal
    Private _fertigungsmengeFaMengeneinheit As Decimal
    Private _istMenge As Decimal

    Private _istNeuerFa As Boolean
    Private _einlasten As Boolean
    Private _farbeId As Integer

    Private _mitMengenkorrektur As Boolean

    Private _collectionKey As String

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

    Public ReadOnly Property PosType() As Integer
      Get
        Return 1
      End Get
    End Property

    Public Property Id() As Integer
      Get
        Return _id
      End Get
      Set(ByVal value As Integer)
        _id = value
      End Set
    End Property

    Public ReadOnly Property Parent() As GrobplanApArtikelIntervall
      Get
        Return _parent
      End Get
    End Property

    Public ReadOnly Property FaBelId() As Integer
      Get
        Return _faBelId
      End Get
    End Property

    Public ReadOnly Property Intervall() As GrobplanIntervall
      Get
        Return _intervall
      End Get
    End Property

    ''' <summary>
    ''' Order matters: the FA-unit quantity is rebuilt first (from the current pallet count when
    ''' MitMengenkorrektur is on, else from the new value), then the pallet count is derived from
    ''' it; the assigned value is stored as given.
    ''' </summary>
    Public Property Fertigungsmenge() As Decimal
      Get
        Return _fertigungsmenge
      End Get
      Set(ByVal value As Decimal)
        If Not _dirty Then
          _dirty = True
        End If
        _fertigungsmenge = value

        ' FertigungsmengeFaMengeneinheit neu berechnen
        RefreshFertigungsmengeFaMengeneinheit(_mitMengenkorrektur)

        ' FertigungsmengePalletten neu berechnen
        RefreshFertigungsmengeAnzahlPaletten()
      End Set
    End Property

    ''' <summary>
    ''' The value passes through basTools.FormatAnzahlPaletten first; the FA-unit quantity is then
    ''' rebuilt (from these pallets with MitMengenkorrektur, else from the current Fertigungsmenge),
    ''' and Fertigungsmenge is converted back from it.
    ''' </summary>
    Public Property AnzahlPaletten() As Decimal
      Get
        Return _anzahlPaletten
      End Get
      Set(ByVal value As Decimal)
        If Not _dirty Then
          _dirty = True
        End If

        _anzahlPaletten = basTools.FormatAnzahlPaletten(value)

        ' FertigungsmengeFaMengeneinheit neu berechnen
        RefreshFertigungsmengeFaMengeneinheit(_mitMengenkorrektur)

        ' Fertigungsmenge neu berechnen
        RefreshFertigungsmenge()
      End Set
    End Property

    ''' <summary>
    ''' An unchanged value returns at once; otherwise Fertigungsmenge and pallets are both derived
    ''' from it, and unlike the public setters Dirty is not set.
    ''' </summary>
    Public Property FertigungsmengeFaMengeneinheit() As Decimal
      Get
        Return _fertigungsmengeFaMengeneinheit
      End Get
      Friend Set(ByVal value As Decimal)

        If _fertigungsmengeFaMengeneinheit = value Then
          Return
        End If

        _fertigungsmengeFaMengeneinheit = value

        ' Fertigungsmenge in Mengenheit der Grobplmenge neu berechnen
        RefreshFertigungsmenge()

        ' FertigungsmengePalletten neu berechnen
        RefreshFertigungsmengeAnzahlPaletten()
      End Set
    End Property

    Public ReadOnly Property IstMenge() As Decimal
      Get
        Return _istMenge
      End Get
    End Property

    ''' <summary>
    ''' For Arbeitstage intervals this is the interval date itself, otherwise the first day of the
    ''' week in Kalenderwoche as CalendarWeekDIN1355 computes it.
    ''' </summary>
    Public ReadOnly Property Sollstarttermin() As Date
      Get
        If Intervall.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
          Return Intervall.Intervall
        Else
          Return CalendarWeekDIN1355.FromInt32(Intervall.Kalenderwoche).FirstDayDate
        End If
      End Get
    End Property

    Public ReadOnly Property IstNeuerFa() As Boolean
      Get
        Return _istNeuerFa
      End Get
    End Property

    Public Property Einlasten() As Boolean
      Get
        Return _einlasten
      End Get
      Set(ByVal value As Boolean)
        _einlasten = value
      End Set
    End Property

    Public Property FarbeId() As Integer
      Get
        Return _farbeId
      End Get
      Friend Set(ByVal value As Integer)
        _farbeId = value
      End Set
    End Property

    Public Property MitMengenkorrektur() As Boolean
      Get
        Return _mitMengenkorrektur
      End Get
      Set(ByVal value As Boolean)
        _mitMengenkorrektur = value
      End Set
    End Property

    ''' <summary>
    ''' Text form of the flag: only the exact string "Ja" turns correction on, and any other text
    ''' turns it off.
    ''' </summary>
    Public Property MitMengenkorrekturText() As String
      Get
        Return If(_mitMengenkorrektur, "Ja", "Nein")
      End Get
      Set(ByVal value As String)
        _mitMengenkorrektur = ConversionHelper.ToBoolean(value = "Ja")
      End Set
    End Property

    ''' <summary>
    ''' Falls back to Id as text when empty; once read the key is cached, so changing Id afterwards
    ''' does not change it.
    ''' </summary>
    Public Property CollectionKey() As String
      Get
        If String.IsNullOrEmpty(_collectionKey) Then
          _collectionKey = Id.ToString
        End If
        Return _collectionKey
      End Get
      Set(ByVal value As String)
        _collectionKey = value
      End Set
    End Property

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Interval date or week number, then FaBelId, joined by a colon, using the same branch as
    ''' Sollstarttermin.
    ''' </summary>
    Public Overrides Function ToString() As String
      If Intervall.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
        Return String.Format("{0}:{1}", Intervall.Intervall, FaBelId)
      Else
        Return String.Format("{0}:{1}", Intervall.Kalenderwoche, FaBelId)
      End If
    End Function

#End Region

#Region "Constructor"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' parent must not be Nothing, and istMengeFa becomes IstMenge; MitMengenkorrektur starts true,
    ''' so quantity changes go through the pallet count by default.
    ''' </summary>
    Public Sub New(ByVal faBelId As Integer, ByVal istMengeFa As Decimal, ByVal istNeuerFa As Boolean, ByVal parent As GrobplanApArtikelIntervall)

      If parent Is Nothing Then
        Throw New ArgumentNullException(NameOf(parent))
      End If

      _faBelId = faBelId
      _istMenge = istMengeFa
      _parent = parent
      _istNeuerFa = istNeuerFa

      ' Mengenkorrektur als Default true setzen

      _mitMengenkorrektur = True
      ' Only new FAs get a FarbeId here, read from a Mandant property reached through three Parent
      ' levels; others keep 0 until the Friend setter assigns one.
      If istNeuerFa Then
        _farbeId = ConversionHelper.ToInt32(parent.Parent.Parent.Man.PropertyManager.GetValue(250207823))
      End If

    End Sub

    ''' <summary>
    ''' Replaces the interval and marks the object changed; the quantities are not recomputed.
    ''' </summary>
    Public Sub SetIntervall(ByVal iv As GrobplanIntervall)
      _intervall = iv
      If Not _dirty Then
        _dirty = True
      End If
    End Sub


#End Region

#Region "Private Methoden"

    Private Sub RefreshFertigungsmenge()

      ' Menge als Grobplanmenge festlegen
      _fertigungsmenge = Parent.Parent.MengenUmrechnung.LagermengeToGrobplanMenge(_fertigungsmengeFaMengeneinheit)

    End Sub

    ''' <summary>
    ''' useAnzahlPaletten chooses the source of the FA-unit quantity: the pallet count or the
    ''' Grobplan quantity.
    ''' </summary>
    Private Sub RefreshFertigungsmengeFaMengeneinheit(ByVal useAnzahlPaletten As Boolean)

      If useAnzahlPaletten Then
        _fertigungsmengeFaMengeneinheit = Parent.Parent.MengenUmrechnung.GrobplanAnzahlPalettenToLagermenge(_anzahlPaletten)
      Else
        _fertigungsmengeFaMengeneinheit = Parent.Parent.MengenUmrechnung.GrobplanmengeToLagerMenge(_fertigungsmenge)
      End If

    End Sub

    ''' <summary>
    ''' Formatted the same way as in the AnzahlPaletten setter, so both paths store comparable
    ''' pallet values.
    ''' </summary>
    Private Sub RefreshFertigungsmengeAnzahlPaletten()
      _anzahlPaletten = basTools.FormatAnzahlPaletten(Parent.Parent.MengenUmrechnung.LagermengeToGrobplanAnzahlPaletten(_fertigungsmengeFaMengeneinheit))
    End Sub

#End Region

  End Class
End Namespace
