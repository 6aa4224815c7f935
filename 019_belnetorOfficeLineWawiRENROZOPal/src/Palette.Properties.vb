' The plain data of a pallet (columns of abaPaletten) that 019, 015 and 016 read and set on Palette; the piece of the class
' that declared them is not in the repository (types as the values assigned to them).
Partial Public Class Palette

  ''' <summary>
  ''' Each property here is a plain auto-property with no validation and no side effects. Until a
  ''' caller sets them, Strings are Nothing (not "" as on KomBeleg), numbers are 0, Booleans are
  ''' False and Dates are Date.MinValue.
  ''' </summary>
  Public Property Aktiv As Boolean
  Public Property BelIdEk As Integer
  Public Property BelIdVk As Integer
  Public Property BelegnummerEk As String
  Public Property BelegnummerVk As String
  Public Property Bestellnummer As String
  Public Property ExternalILN As String
  ''' <summary>
  ''' Freigabedatum, GedrucktDatum, GescanntDatum and StatusDatum read as Date.MinValue when never
  ''' set, so a "not yet set" test must compare with Date.MinValue (or Nothing, which VB maps to
  ''' it).
  ''' </summary>
  Public Property Freigabedatum As Date
  Public Property FreigegebenVon As String
  Public Property GedrucktDatum As Date
  Public Property GescanntDatum As Date
  Public Property IstAnbruchPalette As Boolean
  Public Property IstGeloescht As Boolean
  Public Property IstScanVerarbeitet As Boolean
  Public Property IstVerarbeitet2Fertigmeldung As Boolean
  Public Property Kunde As String
  Public Property KundeAdressNummer As Integer
  Public Property KundeAnrede As String
  Public Property KundeILN As String
  Public Property KundeLand As String
  Public Property KundeMatchcode As String
  Public Property KundeName1 As String
  Public Property KundeName2 As String
  Public Property KundeOrt As String
  Public Property KundePlz As String
  Public Property KundeStrasse As String
  Public Property KundeZusatz As String
  Public Property Langtext As String
  Public Property LetzteInventurBelegId As Integer
  Public Property Lieferant As String
  Public Property LieferantAdressNummer As Integer
  Public Property LieferantAnrede As String
  Public Property LieferantILN As String
  Public Property LieferantLand As String
  Public Property LieferantMatchcode As String
  Public Property LieferantName1 As String
  Public Property LieferantName2 As String
  Public Property LieferantOrt As String
  Public Property LieferantPlz As String
  Public Property LieferantStrasse As String
  Public Property LieferantZusatz As String
  Public Property MaschinenNummer As String
  Public Property PalettenEtikettenJob As Integer
  Public Property SchichtId As Integer
  Public Property Schichtart As Short
  ''' <summary>
  ''' This starts at 0, not vbUndefinedShort (-1), which marks a shift number that is not set, so a
  ''' new pallet reads as shift 0 until a caller assigns one.
  ''' </summary>
  Public Property Schichtnummer As Short
  Public Property SperrGrund As Short
  Public Property StatusBearbeiter As String
  Public Property StatusDatum As Date
  ''' <summary>
  ''' VaterBelegJahr and VaterVersandeinheit are stored separately with no check that both are set;
  ''' a parent left unset reads as 0 and Nothing.
  ''' </summary>
  Public Property VaterBelegJahr As Short
  Public Property VaterVersandeinheit As String
  Public Property VorIdEk As Integer
  Public Property VorIdVk As Integer
  Public Property ZielLagerplatzId As Integer

End Class
