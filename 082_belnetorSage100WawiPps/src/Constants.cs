/*
 * Declares two nested enums with explicit numeric values and a struct of compile-time security
 * constants. There is no logic here, so the values must stay stable wherever they are stored or
 * compared.
 */
namespace belnetor.Sage100.Wawi.Pps
{
	public class Enum
	{
		public enum BehandlungRueckmeldungen
		{
			OfficeLinePpsStandard = 0,
			SollGleichIstBeiNichtVorhandenerRM = 1,
			AnteiligMaterialUndZeitGemFertigmeldung = 2
		}

		public enum DatumFuerRueckmeldung
		{
			Historie = 0,
			AktuellesDatum = 1,
			LetzteFertigmeldung = 2,
			LetzteMaterialrueckmeldung = 3
		}
	}

	public class Constants
	{
		/// <summary>
		/// These are const members, so other assemblies embed their values and must be rebuilt when
		/// a value changes.
		/// </summary>
		public struct Security
		{
			public const short SecurityApp = 48;

			public const string SecurityAppName = "Produktion Erweiterungen";

			public const short SecurityAppRevision = 5;

			public const bool SecurityAppClientLic = true;

			public const bool SecurityAppSupportsLightVersion = true;
		}
	}
}
