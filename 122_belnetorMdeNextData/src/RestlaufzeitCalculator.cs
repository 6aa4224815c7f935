using System;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
	/// <summary>
	/// Finds the last delivery date for an article from its user-defined dwell-time fields.
	/// </summary>
	public static class RestlaufzeitCalculator
	{
		public static DateTime? GetLastLieferdate(RestlaufzeitMode mode, ArtikelItem art, DateTime? herstellungsDatum, DateTime? verfallsDatum)
		{
			if (mode == RestlaufzeitMode.None || mode == RestlaufzeitMode.Verfallsdatum)
				return verfallsDatum;

			// Reads the mode from a user-defined field; an empty field counts as no dwell-time
			// mode.
			var modus = (VerweildauerModus?)art.UserDefinedFields["USER_VerweildauerModus"].GetValue<short>();
			if (modus == null || modus == VerweildauerModus.None)
				return verfallsDatum;

			var hersteller = art.UserDefinedFields["USER_VerweildauerHersteller"].GetValue<int>();
			var lieferant = art.UserDefinedFields["USER_VerweildauerZentrallager"].GetValue<int>();
			var zlager = art.UserDefinedFields["USER_VerweildauerVerkaufsstelle"].GetValue<int>();
			var bestimmung = art.UserDefinedFields["USER_VerweildauerEndverbraucher"].GetValue<int>();

			// In dwell-time mode, days count forward from the manufacturing date; any other mode
			// counts backward from the expiry date.
			var vorzeichen = modus == VerweildauerModus.Verweildauer ? 1 : -1;
			var basisDatum = (modus == VerweildauerModus.Verweildauer ? herstellungsDatum : verfallsDatum);

			var restlaufzeit = 0;
			// Each stage includes the days of every earlier stage. For example, with Hersteller 10
			// and Zentrallager 5, VerweildauerZentrallager gives 15 days. Kundenspezifisch adds
			// none and returns the base date itself.
			switch (mode)
			{
				case RestlaufzeitMode.None:
				case RestlaufzeitMode.Verfallsdatum:
					return verfallsDatum;
				case RestlaufzeitMode.VerweildauerHersteller:
					restlaufzeit += hersteller ?? 0;
					break;
				case RestlaufzeitMode.VerweildauerZentrallager:
					restlaufzeit += (hersteller ?? 0) + (lieferant ?? 0);
					break;
				case RestlaufzeitMode.VerweildauerVerkaufsstelle:
					restlaufzeit += (hersteller ?? 0) + (lieferant ?? 0) + (zlager ?? 0);
					break;
				case RestlaufzeitMode.VerweildauerEndverbraucher:
					restlaufzeit += (hersteller ?? 0) + (lieferant ?? 0) + (zlager ?? 0) + (bestimmung ?? 0);
					break;
				case RestlaufzeitMode.Kundenspezifisch:
					break;
			}

			// A missing base date yields no last delivery date.
			return basisDatum?.AddDays(restlaufzeit * vorzeichen);
		}
	}
}
