/*
 * Holds fixed integer identifiers as public constants; this file only defines them and contains no
 * code that uses them.
 */
namespace belnetor.Sage100.Wawi.Pps
{
	public static class ManPropPpsErweiterungen
	{
		public const int BehandlungRueckmeldungen = 250207801;

		public const int PalettenDefizitBeiMAError = 250207803;

		public const int FehlerBeiDefizitRueckmeldungVersandeinheitenBestand = 250207803;

		public const int GesamtRueckmeldungFertigungsmengeSplitten = 250207809;

		public const int DatumFuerGesamt = 250207811;
	}
}
