/*
 * Maps a demand-cover mode to a new instance of the matching IBedarfsDecker implementation,
 * creating a fresh object on every call. Any mode not listed returns null, so callers must check
 * the result before using it.
 */
using static belnetor.Sage100.Wawi.Verfuegbarkeit.Enums;

using belnetor.Shared;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic.BedarfsDecker
{
	public class BedarfsDeckerFactory
	{
		public static IBedarfsDecker CreateBedarfsDecker(BedarfsdeckerModus bedarfsdeckerModus)
		{
			switch (bedarfsdeckerModus)
			{
				case BedarfsdeckerModus.DispoStapelEinkauf:        // Bedarfsdecker: Disposition - Dispositionsstapel - Einkauf
                    return new BedarfsDeckerDispoStapel();

				case BedarfsdeckerModus.DispoStapelProduktion:        // Bedarfsdecker: Disposition - Dispositionsstapel - Produktion
                    return new BedarfsDeckerFaStapel();

				case BedarfsdeckerModus.Bestellung:        // Bedarfsdecker: Einkauf - Bestellung
                    return new BedarfsDeckerEk();

				case BedarfsdeckerModus.Fertigungsauftrag: // Bedarfsdecker: Produktion - Fertigungsauftrag
					return new BedarfsDeckerFa();

				// Unknown or unset modes end here and give null rather than an exception.
				default:
					return null;
			}
		}
	}
}
