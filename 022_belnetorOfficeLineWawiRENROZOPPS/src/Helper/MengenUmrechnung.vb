' Converts quantities of one article variant between its base unit, stock unit, sales unit,
' packaging unit, weight in kilograms or tonnes, pallets and the unit chosen for Grobplan
' planning. The constructor loads units, factors, decimal counts and the stock-unit weight once,
' from ArtikelHelperOL, the article variants table and EtikettenConfigDataProvider.
' SetMaxGrobplanMengenart then picks the Grobplan unit kind, and Initialize derives the Grobplan
' factors from that choice. Every conversion passes through the base quantity: GetMengeBasis turns
' any kind into base, GetMenge turns base into any kind, and the public methods chain the two.
' Only Initialize and SetMaxGrobplanMengenart write the fields.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools

Namespace Helper
	''' <summary>
	''' Each instance serves exactly one article number and variant id, so a different variant needs
	''' a new instance.
	''' </summary>
	Public Class MengenUmrechnung
		''' <summary>
		''' Set only by the constructor, and read by Initialize to load the variant's data.
		''' </summary>
		Private ReadOnly _artikelnummer As String
		Private ReadOnly _auspraegungId As Integer

		' Mengeneinheiten
		Private _basismengeneinheit As String
		Private _lagermengeneinheit As String
		Private _verkaufsmengeneinheit As String
		Private _verpackungsmengeneinheit As String

		' Grobplanmenge
		Private _grobplanMengenart As GrobplanEnum.GrobplanMengenart
		''' <summary>
		''' Starts empty, so GrobplanMengeneinheit returns an empty string rather than Nothing when
		''' Initialize never ran.
		''' </summary>
		Private _grobplanMengeneinheit As String = String.Empty

		' Umrechnungsfaktoren
		Private _umrechnungsfaktorLme As Decimal
		''' <summary>
		''' Base units per sales unit; it is also multiplied with _umrechnungsfaktorVpVk to reach
		''' the packaging unit.
		''' </summary>
		Private _umrechnungsfaktorVk As Decimal
		''' <summary>
		''' Used only as a multiplier on _umrechnungsfaktorVk, which together give base units per
		''' packaging unit.
		''' </summary>
		Private _umrechnungsfaktorVpVk As Decimal
		Private _umrechnungsfaktorGrobplan As Double
		''' <summary>
		''' The Grobplan factor relative to one stock unit rather than to the base unit.
		''' </summary>
		Private _umrechnungsfaktorLmeGrobplan As Double
		''' <summary>
		''' Trade units per pallet, taken from the EtikettenConfig; zero disables every pallet
		''' conversion.
		''' </summary>
		Private _umrechnungsfaktorPaletteHandelseinheiten As Decimal

		' Dezimalstellen
		Private _dezimalstellenBasis As Int16
		Private _dezimalstellenLager As Int16
		Private _dezimalstellenVk As Int16
		''' <summary>
		''' Read from a client property in SetMaxGrobplanMengenart and passed to Math.Round, which
		''' throws for a digit count outside 0 to 15.
		''' </summary>
		Private _dezimalstellenGrobplan As Int16

		' Lagermengeneinheit und Gewicht
		Private _gewichtLagermenge As Decimal = Decimal.Zero

		' Palette
		Private _hatPalettenMengeneinheit As Boolean
		''' <summary>
		''' Pallet content expressed in Grobplan units; it stays zero when the Grobplan factor is
		''' zero.
		''' </summary>
		Private _mengeProPalette As Decimal = Decimal.Zero
		''' <summary>
		''' Unit kind in which the pallet's trade units are counted; it is only meaningful when
		''' _hatPalettenMengeneinheit is True.
		''' </summary>
		Private _paletteMengenart As Renlarex.OfficeLine.Engine.ArtikelMengenart


		' Mengeneinheiten
		Private _hatLagermengeneinheit As Boolean
		Private _hatVerkaufsmengeneinheit As Boolean
		Private _hatVerpackungsmengeneinheit As Boolean


		''' <summary>
		''' Leaves every field at its default, so no units are loaded and all factors and weights
		''' are zero.
		''' </summary>
		Public Sub New()

		End Sub

		''' <summary>
		''' CTor
		''' </summary>
		''' <param name="man">Mandant</param>
		''' <param name="artikelnummer">Artikelnummer</param>
		''' <param name="auspraegungId">Auspraegung Id</param>
		Public Sub New(man As Renlarex.OfficeLine.Engine.Mandant, artikelnummer As String, auspraegungId As Integer)
			' The article number is not checked here; a bad number surfaces as an
			' OfficeLineException from Initialize.
			If man Is Nothing Then Throw New ArgumentNullException("man")

			' Both key fields must be set before Initialize, because it loads the article data
			' with them.
			_artikelnummer = artikelnummer
			_auspraegungId = auspraegungId
			Initialize(man)
		End Sub


		Public ReadOnly Property Artikelnummer As String
			Get
				Return _artikelnummer
			End Get
		End Property

		Public ReadOnly Property AuspraegungId As Integer
			Get
				Return _auspraegungId
			End Get
		End Property

		''' <summary>
		''' Basismengeneinheit
		''' </summary>
		Public ReadOnly Property Basismengeneinheit As String
			Get
				Return _basismengeneinheit
			End Get
		End Property

		''' <summary>
		''' Lagermengeneinheit
		''' </summary>
		Public ReadOnly Property Lagermengeneinheit As String
			Get
				Return _lagermengeneinheit
			End Get
		End Property

		''' <summary>
		''' Verkaufsmengeneinheit
		''' </summary>
		Public ReadOnly Property Verkaufsmengeneinheit As String
			Get
				Return _verkaufsmengeneinheit
			End Get
		End Property

		''' <summary>
		''' Verpackungsmengeneinheit
		''' </summary>
		Public ReadOnly Property Verpackungsmengeneinheit As String
			Get
				Return _verpackungsmengeneinheit
			End Get
		End Property

#Region "Grobplanmenge"
		''' <summary>
		''' Grobplanmengeneinheit
		''' </summary>
		Public ReadOnly Property GrobplanMengeneinheit As String
			Get
				Return _grobplanMengeneinheit
			End Get
		End Property

#End Region

		''' <summary>
		''' Dezimalstellen Basismenge
		''' </summary>
		Public ReadOnly Property DezimalstellenBasis As Int16
			Get
				Return _dezimalstellenBasis
			End Get
		End Property

		''' <summary>
		''' Dezimalstellen Lagermengeneinheit
		''' </summary>
		Public ReadOnly Property DezimalstellenLager As Int16
			Get
				Return _dezimalstellenLager
			End Get
		End Property

		''' <summary>
		''' Dezimalstellen Verkaufmengeneinheit
		''' </summary>
		Public ReadOnly Property DezimalstellenVk As Int16
			Get
				Return _dezimalstellenVk
			End Get
		End Property

		''' <summary>
		''' Dezimalstellen Grobplanmengeneinheit
		''' </summary>
		Public ReadOnly Property DezimalstellenGrobplan As Int16
			Get
				Return _dezimalstellenGrobplan
			End Get
		End Property

		''' <summary>
		''' Flag Lagermengeneinheit defniert
		''' </summary>
		Public ReadOnly Property HatLagermengeneinheit As Boolean
			Get
				Return _hatLagermengeneinheit
			End Get
		End Property

		''' <summary>
		''' Flag Verkaufsmengeneinheit defniert
		''' </summary>
		Public ReadOnly Property HatVerkaufsmengeneinheit As Boolean
			Get
				Return _hatVerkaufsmengeneinheit
			End Get
		End Property

		''' <summary>
		''' Flag Verpackungsmengeneinheit defniert
		''' </summary>
		Public ReadOnly Property HatVerpackungsmengeneinheit As Boolean
			Get
				Return _hatVerpackungsmengeneinheit
			End Get
		End Property

		''' <summary>
		''' Umrechnungsfaktor Basismenge in Lagermengeneinheit
		''' </summary>
		Public ReadOnly Property UmrechnungsfaktorLme As Decimal
			Get
				Return _umrechnungsfaktorLme
			End Get
		End Property

		''' <summary>
		''' Umrechnungsfaktor Basismenge in Verkaufsmengeneinheit
		''' </summary>
		Public ReadOnly Property UmrechnungsfaktorVk As Decimal
			Get
				Return _umrechnungsfaktorVk
			End Get
		End Property

		''' <summary>
		''' Umrechnungsfaktor Basismenge in Verpackungsmengeneinheit
		''' </summary>
		Public ReadOnly Property UmrechnungsfaktorVpVk As Decimal
			Get
				Return _umrechnungsfaktorVpVk
			End Get
		End Property

		''' <summary>
		''' Umrechnungsfaktor Grobplanmengeneinheit in Basis
		''' </summary>
		Public ReadOnly Property UmrechnungsfaktorGrobplan As Double
			Get
				Return _umrechnungsfaktorGrobplan
			End Get
		End Property
		''' <summary>
		''' Equals 1 when the Grobplan kind is Lager, otherwise the Grobplan factor divided by the
		''' stock-unit factor, as computed in Initialize.
		''' </summary>
		Public ReadOnly Property UmrechnungsfaktorLmeGrobplan As Double
			Get
				Return _umrechnungsfaktorLmeGrobplan
			End Get
		End Property

#Region "Lagermengeneinheit und Gewicht"
		''' <summary>
		''' Gewicht der Lagermenge
		''' </summary>
		Public ReadOnly Property GewichtLagermenge As Decimal
			Get
				Return _gewichtLagermenge
			End Get
		End Property

#End Region

#Region "Palette"
		''' <summary>
		''' Mengen einer Palette
		''' </summary>
		Public ReadOnly Property MengeProPalette As Decimal
			Get
				Return _mengeProPalette
			End Get
		End Property

		''' <summary>
		''' Flag Palettenmengeneinheit defniert
		''' </summary>
		Public ReadOnly Property HatPalettenMengeneinheit As Boolean
			Get
				Return _hatPalettenMengeneinheit
			End Get
		End Property
#End Region

		''' <summary>
		''' Maximale Mengenart für Grobplan
		''' </summary>
		Public ReadOnly Property GrobplanMengenart As GrobplanEnum.GrobplanMengenart
			Get
				Return _grobplanMengenart
			End Get
		End Property


#Region "Mengenumrechnung Lager => Grobplan"

		''' <summary>
		''' Umrechnung von Basismenge in Grobplanmenge
		''' </summary>
		''' <param name="menge">Menge</param>
		Public Function BasismengeToGrobplanMenge(menge As Decimal) As Decimal
			If _umrechnungsfaktorGrobplan = 0 Then Return Decimal.Zero
			' Divides base by base-per-Grobplan-unit, so 120 base with a factor of 12 gives 10.
			' Math.Round on a Double rounds midpoints to even by default, so 2.5 becomes 2.
			Return Math.Round(Convert.ToDouble(menge) / _umrechnungsfaktorGrobplan, _dezimalstellenGrobplan)
		End Function
		''' <summary>
		''' Umrechnung von Basismenge in Gewicht
		''' </summary>
		''' <param name="menge">Menge</param>
		Public Function BasismengeToGewicht(menge As Decimal) As Decimal
			' Weight is defined per stock unit, so the base quantity is first brought into stock
			' units.
			Dim mengeLager As Decimal = GetMenge(menge, GrobplanEnum.GrobplanMengenart.Lager)
			Return LagermengeToGewicht(mengeLager)
		End Function


		''' <summary>
		''' Umrechnung von Lagermenge in Grobplanmenge
		''' </summary>
		''' <param name="menge">Menge</param>
		Public Function LagermengeToGrobplanMenge(menge As Decimal) As Decimal
			' Goes Lager to base to Grobplan, so both the stock and Grobplan roundings apply.
			Dim basisMenge = GetMengeBasis(menge, GrobplanEnum.GrobplanMengenart.Lager)
			Return BasismengeToGrobplanMenge(basisMenge)
		End Function

		''' <summary>
		''' Umrechnung von Lagermenge in Gewicht
		''' </summary>
		''' <param name="menge">Menge</param>
		Public Function LagermengeToGewicht(menge As Decimal) As Decimal
			' No rounding; zero whenever no weight per stock unit was found.
			Dim gewicht = menge * _gewichtLagermenge

			Return gewicht
		End Function

#Region "Paletten"

		''' <summary>
		''' Umrechnung von Basismenge in Palettenmenge(-einheiten)
		''' </summary>
		''' <returns>Palettenmenge (Handelseinheiten, normalerweise im St.)</returns>
		Public Function BasismengeToPalettenMengeHandelseinheiten(menge As Decimal) As Decimal
			Dim mengePaletteHandelseinheiten As Decimal = Decimal.Zero

			' Without a pallet unit, or with a zero pallet factor, the result is zero instead of a
			' conversion.
			If Not HatPalettenMengeneinheit Then Return mengePaletteHandelseinheiten
			If (_umrechnungsfaktorPaletteHandelseinheiten = Decimal.Zero) Then Return mengePaletteHandelseinheiten

			' The pallet's unit kind is passed by its numeric value as a Grobplan unit kind, so
			' GetMenge throws if that value is not one of its cases.
			mengePaletteHandelseinheiten = GetMenge(menge, _paletteMengenart)

			Return mengePaletteHandelseinheiten
		End Function

		''' <summary>
		''' Umrechnung von Lagermenge in Palettenmenge(-einheiten)
		''' </summary>
		''' <returns>Palettenmenge (Handelseinheiten, normalerweise im St.)</returns>
		Public Function LagermengeToPalettenMengeHandelseinheiten(menge As Decimal) As Decimal
			Dim mengePaletteHandelseinheiten As Decimal = Decimal.Zero

			If Not HatPalettenMengeneinheit Then Return mengePaletteHandelseinheiten
			If (_umrechnungsfaktorPaletteHandelseinheiten = Decimal.Zero) Then Return mengePaletteHandelseinheiten

			' The same guards as in BasismengeToPalettenMengeHandelseinheiten are repeated here,
			' so a zero is returned before any conversion runs.
			Dim mengeBasis As Decimal = GetMengeBasis(menge, GrobplanEnum.GrobplanMengenart.Lager)
			mengePaletteHandelseinheiten = BasismengeToPalettenMengeHandelseinheiten(mengeBasis)

			Return mengePaletteHandelseinheiten
		End Function

		''' <summary>
		''' Umrechnung Menge der Lagermengeneinheit in ganze Anzahl Paletten
		''' </summary>
		''' <param name="menge">Menge in Lagermengeneinheit</param>
		Public Function LagermengeToGrobplanAnzahlPaletten(menge As Decimal) As Decimal
			Dim anzahlPaletten As Decimal = Decimal.Zero

			Dim rundungAufgeschlagen = False

			If Not HatPalettenMengeneinheit Then Return anzahlPaletten
			If _umrechnungsfaktorPaletteHandelseinheiten = Decimal.Zero Then Return anzahlPaletten

			Dim mengeHandelseinheiten As Decimal = LagermengeToPalettenMengeHandelseinheiten(menge)
			' Trade units divided by trade units per pallet; for example, 540 / 240 = 2.25 pallets
			' before rounding.
			anzahlPaletten = mengeHandelseinheiten / _umrechnungsfaktorPaletteHandelseinheiten

			' nach oben aufrunden
			If Fix(anzahlPaletten) <> anzahlPaletten Then
				' Rounds away from zero to whole pallets: 2.25 becomes 3 and -2.25 becomes -3,
				' while whole values such as 2 stay unchanged.
				If anzahlPaletten > Decimal.Zero Then
					anzahlPaletten = Fix(anzahlPaletten) + 1
				Else
					anzahlPaletten = Fix(anzahlPaletten) - 1
				End If
			End If

			Return anzahlPaletten
		End Function

#End Region

#End Region


#Region "Mengenumrechnung Grobplan => Lager"

		''' <summary>
		''' Umrechung von Grobplanmenge in Basismenge
		''' </summary>
		''' <param name="menge">Menge</param>
		''' <returns></returns>
		Public Function GrobplanmengeToBasisMenge(menge As Decimal) As Decimal
			' Multiplies by base-per-Grobplan-unit and rounds to base decimals; with a factor of 0
			' the result is 0, so no guard is needed.
			Dim mengeBasis As Decimal = Math.Round(Convert.ToDouble(menge) * _umrechnungsfaktorGrobplan, _dezimalstellenBasis)
			Return mengeBasis
		End Function

		''' <summary>
		''' Umrechung von Grobplanmenge in Lagermenge
		''' </summary>
		''' <param name="menge">Menge</param>
		''' <returns></returns>
		Public Function GrobplanmengeToLagerMenge(menge As Decimal) As Decimal
			' Computed like GrobplanmengeToBasisMenge and then converted from base into stock
			' units.
			Dim mengeBasis As Decimal = Math.Round(Convert.ToDouble(menge) * _umrechnungsfaktorGrobplan, _dezimalstellenBasis)

			Return GetMenge(mengeBasis, GrobplanEnum.GrobplanMengenart.Lager)
		End Function

#Region "Paletten"

		''' <summary>
		''' Umrechung von Grobplananzahl Paletten in Basismenge
		''' </summary>
		''' <param name="anzahlPal">Anzahl Paletten</param>
		Public Function GrobplanAnzahlPalettenToBasismenge(anzahlPal As Decimal) As Decimal
			Dim basisMenge As Decimal = Decimal.Zero

			If Not HatPalettenMengeneinheit Then Return basisMenge
			If _umrechnungsfaktorPaletteHandelseinheiten = Decimal.Zero Then Return basisMenge

			' Pallets times trade units per pallet; for example, 2 × 240 = 480 trade units.
			Dim mengePaletteHandelseinheiten As Decimal = anzahlPal * _umrechnungsfaktorPaletteHandelseinheiten

			' The trade units are turned into base through the pallet's unit kind, passed by its
			' numeric value.
			basisMenge = GetMengeBasis(mengePaletteHandelseinheiten, _paletteMengenart)

			Return basisMenge
		End Function

		''' <summary>
		''' Umrechung von Grobplananzahl Paletten in Lagermenge
		''' </summary>
		''' <param name="anzahlPal">Anzahl Paletten</param>
		Public Function GrobplanAnzahlPalettenToLagermenge(anzahlPal As Decimal) As Decimal
			' Pallet count to base, then base to stock units, so it is zero when no pallet unit
			' exists.
			Dim basisMenge = GrobplanAnzahlPalettenToBasismenge(anzahlPal)
			Dim mengeLagermengeneinheit = GetMenge(basisMenge, GrobplanEnum.GrobplanMengenart.Lager)
			Return mengeLagermengeneinheit
		End Function

#End Region

#End Region

		''' <summary>
		''' Ermittelt die Menge der Basismengeneinheit
		''' </summary>
		''' <param name="menge">Ausgangsmenge</param>
		''' <param name="mengenart">Ausgangsmengenart</param>
		Public Function GetMengeBasis(menge As Decimal, mengenart As GrobplanEnum.GrobplanMengenart) As Decimal
			Dim mengeBasis As Decimal
			' Inverse of GetMenge: the Boolean passed to ArtikelMengen.Transform is True here and
			' False there, with the same factor and decimal count for each kind.
			Select Case mengenart
				Case GrobplanEnum.GrobplanMengenart.Basis
					mengeBasis = menge
				Case GrobplanEnum.GrobplanMengenart.Lager
					' The decimal count passed is that of the source unit, stock here and sales
					' for both Handel and Verpackung.
					mengeBasis = ArtikelMengen.Transform(menge, _umrechnungsfaktorLme, True, _dezimalstellenLager, 0)
				Case GrobplanEnum.GrobplanMengenart.Handel
					mengeBasis = ArtikelMengen.Transform(menge, _umrechnungsfaktorVk, True, _dezimalstellenVk, 0)
				Case GrobplanEnum.GrobplanMengenart.Verpackung
					' The packaging factor is the sales factor times the packaging-to-sales
					' factor, for example 6 × 4 = 24.
					mengeBasis = ArtikelMengen.Transform(menge, _umrechnungsfaktorVk * _umrechnungsfaktorVpVk, True, _dezimalstellenVk, 0)
				Case GrobplanEnum.GrobplanMengenart.GewichtKilogramm
					If _gewichtLagermenge <> 0D Then
						' Kilograms divided by weight per stock unit gives stock units, for
						' example 50 / 2.5 = 20, which the recursive call then turns into base.
						Dim mengeLagermengeneinheit = menge / _gewichtLagermenge
						mengeBasis = GetMengeBasis(mengeLagermengeneinheit, GrobplanEnum.GrobplanMengenart.Lager)
					Else
						mengeBasis = Decimal.Zero
					End If

				Case GrobplanEnum.GrobplanMengenart.GewichtTonnen
					If _gewichtLagermenge <> 0D Then
						' Tonnes become kilograms first: 0.05 × 1000 / 2.5 = 20 stock units.
						Dim mengeLagermengeneinheit = menge * 1000 / _gewichtLagermenge
						mengeBasis = GetMengeBasis(mengeLagermengeneinheit, GrobplanEnum.GrobplanMengenart.Lager)
					Else
						mengeBasis = Decimal.Zero
					End If

				' Any unit kind outside these six cases raises a generic Exception.
				Case Else
					Throw New Exception($"Mengenart '{mengenart}' für Grobplan nicht ünterstützt.")
			End Select

			Return mengeBasis
		End Function

		''' <summary>
		''' Ermittelt die Menge der gesuchten Mengeneinheit
		''' </summary>
		''' <param name="mengeBasis">Ausgangsmenge</param>
		''' <param name="mengenart">gesuchte Mengenart</param>
		Public Function GetMenge(mengeBasis As Decimal, mengenart As GrobplanEnum.GrobplanMengenart) As Decimal
			Dim menge As Decimal

			Select Case mengenart
				Case GrobplanEnum.GrobplanMengenart.Basis
					menge = mengeBasis
				Case GrobplanEnum.GrobplanMengenart.Lager
					' Uses the target unit's decimal count, mirroring GetMengeBasis.
					menge = ArtikelMengen.Transform(mengeBasis, _umrechnungsfaktorLme, False, _dezimalstellenLager, 0)
				Case GrobplanEnum.GrobplanMengenart.Handel
					menge = ArtikelMengen.Transform(mengeBasis, _umrechnungsfaktorVk, False, _dezimalstellenVk, 0)
				Case GrobplanEnum.GrobplanMengenart.Verpackung
					menge = ArtikelMengen.Transform(mengeBasis, _umrechnungsfaktorVk * _umrechnungsfaktorVpVk, False, _dezimalstellenVk, 0)
				Case GrobplanEnum.GrobplanMengenart.GewichtKilogramm
					If _gewichtLagermenge <> 0D Then
						' Weight goes through the stock unit, for example 20 stock units × 2.5 =
						' 50 kg.
						Dim mengeLagermengeneinheit = GetMenge(mengeBasis, GrobplanEnum.GrobplanMengenart.Lager)
						menge = mengeLagermengeneinheit * _gewichtLagermenge
					Else
						menge = Decimal.Zero
					End If

				Case GrobplanEnum.GrobplanMengenart.GewichtTonnen
					If _gewichtLagermenge <> 0D Then
						Dim mengeLagermengeneinheit = GetMenge(mengeBasis, GrobplanEnum.GrobplanMengenart.Lager)
						' Kilograms divided by 1000, for example 50 / 1000 = 0.05 t; it is zero
						' without a weight.
						menge = (mengeLagermengeneinheit * _gewichtLagermenge) / 1000
					Else
						menge = Decimal.Zero
					End If

				Case Else
					Throw New Exception($"Mengenart '{mengenart}' für Grobplan nicht ünterstützt.")
			End Select

			Return menge
		End Function

		Private Sub Initialize(man As Renlarex.OfficeLine.Engine.Mandant)
			Try
				' Any error reported by the helper is turned into an OfficeLineException before a
				' field is filled, so a failed load leaves no partly built instance.
				Dim ahelper As belnetor.OfficeLine.Integration.ArtikelHelperOL = New ArtikelHelperOL(man, _artikelnummer, _auspraegungId, Nothing)
				If ahelper.Errors.NumberOfErrors > 0 Then
					Throw New OfficeLineException(ahelper.Errors.GetDescriptionSummary())
				End If


				_basismengeneinheit = ahelper.Basismengeneinheit
				_dezimalstellenBasis = ahelper.DezimalstellenBasis
				_lagermengeneinheit = ahelper.Lagermengeneinheit
				_dezimalstellenLager = ahelper.DezimalstellenLager
				_umrechnungsfaktorLme = ahelper.UmrechnungsfaktorLME
				_hatLagermengeneinheit = ahelper.HatLagermengeneinheit
				_verkaufsmengeneinheit = ahelper.Verkaufsmengeneinheit
				_dezimalstellenVk = ahelper.DezimalstellenVK
				_umrechnungsfaktorVk = ahelper.UmrechnungsfaktorVK
				_hatVerkaufsmengeneinheit = ahelper.HatVerkaufsmengeneinheit
				_verpackungsmengeneinheit = ahelper.VerpackungseinheitVK
				_umrechnungsfaktorVpVk = ahelper.UmrechnungsfaktorVPVK
				_hatVerpackungsmengeneinheit = ahelper.HatVerpackungsmengeneinheit


				' Reset first, so a variant missing from the table keeps a weight of zero and all
				' weight conversions return zero.
				_gewichtLagermenge = Decimal.Zero
				Dim gewichtServiceBak = True
				Dim artvar As Renlarex.OfficeLine.Data.Entities.Main.ArtikelVariantenItem = man.MainDevice.Entities.ArtikelVarianten.GetItem(_artikelnummer, man.Id, _auspraegungId)
				If artvar IsNot Nothing Then
					_gewichtLagermenge = artvar.GewichtLMEValue
				End If

				Dim gewichtServiceBak2 = True
				' A pallet unit counts only when the label configuration matches this article
				' number, defines a trade-unit kind and has a non-zero factor.
				_hatPalettenMengeneinheit = False
				Dim etk As Basic.EtikettenConfig = Paletten.EtikettenConfigDataProvider.GetConfig(man, _artikelnummer, _auspraegungId, "", False, False)
				If etk IsNot Nothing AndAlso etk.Artikelnummer = _artikelnummer AndAlso etk.MengeArtHandelseinheitDefined Then
					If ahelper.UserProperties.Contains("USER_GewichtVkNetto") Then

					End If

					_paletteMengenart = CType(etk.MengeartHandelseinheit, Renlarex.OfficeLine.Engine.ArtikelMengenart)
					_umrechnungsfaktorPaletteHandelseinheiten = etk.VPVKUmrechnung
					If _umrechnungsfaktorPaletteHandelseinheiten <> Decimal.Zero Then _hatPalettenMengeneinheit = True
				End If

				' Must run after the Hat flags above are set, because it reads them to fall back
				' to an available unit kind.
				SetMaxGrobplanMengenart(man)

				_mengeProPalette = Decimal.Zero
				' Sets the Grobplan unit name and its base-per-unit factor for the chosen kind.
				Select Case _grobplanMengenart
					Case GrobplanEnum.GrobplanMengenart.Basis
						_grobplanMengeneinheit = _basismengeneinheit
						_umrechnungsfaktorGrobplan = 1
					Case GrobplanEnum.GrobplanMengenart.Lager
						_grobplanMengeneinheit = _lagermengeneinheit
						_umrechnungsfaktorGrobplan = _umrechnungsfaktorLme
						' Only this branch sets the stock-relative factor directly; every other
						' kind gets it from the block below.
						_umrechnungsfaktorLmeGrobplan = 1
					Case GrobplanEnum.GrobplanMengenart.Handel
						_grobplanMengeneinheit = _verkaufsmengeneinheit
						_umrechnungsfaktorGrobplan = _umrechnungsfaktorVk
					Case GrobplanEnum.GrobplanMengenart.Verpackung
						_grobplanMengeneinheit = _verpackungsmengeneinheit
						_umrechnungsfaktorGrobplan = _umrechnungsfaktorVk * _umrechnungsfaktorVpVk
					Case GrobplanEnum.GrobplanMengenart.GewichtKilogramm
						_grobplanMengeneinheit = "kg"
						' Base units per kilogram: the LME factor divided by the weight per LME. For
						' example, 10 / 2.5 = 4. Without a weight the factor stays 0.
						If _gewichtLagermenge <> 0D Then _umrechnungsfaktorGrobplan = Convert.ToDouble(_umrechnungsfaktorLme / _gewichtLagermenge)
					Case GrobplanEnum.GrobplanMengenart.GewichtTonnen
						_grobplanMengeneinheit = "t"
						' Same as kilograms, times 1000. For example, 10 / 2.5 * 1000 = 4000.
						If _gewichtLagermenge <> 0D Then _umrechnungsfaktorGrobplan = Convert.ToDouble(_umrechnungsfaktorLme * 1000 / _gewichtLagermenge)
					Case Else
						Throw New Exception($"Mengenart '{_grobplanMengenart}' für Grobplan nicht ünterstützt.")
				End Select


				' Rescales the Grobplan factor to stock units, for example a Grobplan factor of 12
				' with a stock factor of 4 gives 3, and a stock factor of 1 keeps 12.
				If _grobplanMengenart <> GrobplanEnum.GrobplanMengenart.Lager Then
					If _umrechnungsfaktorLme = 1 Then
						_umrechnungsfaktorLmeGrobplan = _umrechnungsfaktorGrobplan
					Else
						_umrechnungsfaktorLmeGrobplan = _umrechnungsfaktorGrobplan / _umrechnungsfaktorLme
					End If
				End If

				' Trade units per pallet divided by base per Grobplan unit, for example 240 / 4 =
				' 60.
				If _umrechnungsfaktorGrobplan <> 0 Then
					_mengeProPalette = _umrechnungsfaktorPaletteHandelseinheiten / _umrechnungsfaktorGrobplan
				End If


			Catch ex As Exception
				Throw
			End Try
		End Sub

		''' <summary>
		''' Bestimmt die höchste Mengeneinheit (die über die niedrigste Dezimalstellenanzahl verfügt) 
		''' auf Basis der Konfiguration des Grobplanauftrages.
		''' </summary>
		Private Sub SetMaxGrobplanMengenart(man As Renlarex.OfficeLine.Engine.Mandant)
			' The configured Grobplan unit kind and its decimal count come from two client
			' property values, read by the numeric ids given here.
			_grobplanMengenart = CType(ConversionHelper.ToInt32(man.PropertyManager.GetValue(250207827)), GrobplanEnum.GrobplanMengenart)
			_dezimalstellenGrobplan = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250207828))

			Dim usestar = True

			' The comparisons with True return as soon as the configured kind is usable: packaging
			' and sales need their unit to exist, stock needs a stock unit, and base and weight
			' kinds are always kept.
			If usestar = (_grobplanMengenart = GrobplanEnum.GrobplanMengenart.Verpackung AndAlso HatVerpackungsmengeneinheit) Then Return
			If usestar = (_grobplanMengenart = GrobplanEnum.GrobplanMengenart.Handel AndAlso HatVerkaufsmengeneinheit) Then Return
			If usestar = (_grobplanMengenart = GrobplanEnum.GrobplanMengenart.Lager AndAlso HatLagermengeneinheit) Then Return
			If usestar = (_grobplanMengenart = GrobplanEnum.GrobplanMengenart.Basis) Then Return

			If usestar = (_grobplanMengenart = GrobplanEnum.GrobplanMengenart.GewichtKilogramm) Then Return
			If usestar = (_grobplanMengenart = GrobplanEnum.GrobplanMengenart.GewichtTonnen) Then Return

			'Wenn _grobplanMengenart nicht anwendbar => suche nächstbessere
			If _grobplanMengenart = GrobplanEnum.GrobplanMengenart.Verpackung Then
				' An unusable packaging kind falls back to sales, then stock, then base, stopping
				' at the first kind whose unit exists.
				_grobplanMengenart = GrobplanEnum.GrobplanMengenart.Handel
			End If

			' Also reached directly when sales was configured but the article has no sales unit.
			If _grobplanMengenart = GrobplanEnum.GrobplanMengenart.Handel Then
				If HatVerkaufsmengeneinheit Then Return
				_grobplanMengenart = GrobplanEnum.GrobplanMengenart.Lager
			End If

			' When no stock unit exists either, base is the final fallback. A configured value
			' outside the known kinds falls through unchanged, and Initialize then throws in its
			' Case Else.
			If _grobplanMengenart = GrobplanEnum.GrobplanMengenart.Lager Then
				If HatLagermengeneinheit Then Return
				_grobplanMengenart = GrobplanEnum.GrobplanMengenart.Basis
			End If

			Return
		End Sub
	End Class
End Namespace
