using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next
{
	public static class Constants
	{
		/// <summary>
		/// Positions booked against article units; these are the types accepted in that group, and
		/// each group holds its types as a fixed array.
		/// </summary>
#if OTHER_VERSION // position types of another app (textile/production kinds); this version's article line is MdePositionsType.Artikel
		public static MdePositionsType[] PosTypesArtVe { get; } = new MdePositionsType[] {  MdePositionsType.Artikelbeleg, MdePositionsType.Ausschuss, MdePositionsType.Faulstapel, MdePositionsType.ZusaetzlicheArbeitszeit, MdePositionsType.Maschinenlos, MdePositionsType.Nacharbeit, MdePositionsType.Tuchentnahme, MdePositionsType.Zuschnitt };
		public static MdePositionsType[] PosTypesArtVeInv { get; } = new MdePositionsType[] { MdePositionsType.ArtVerInvent };
#else
		public static MdePositionsType[] PosTypesArtVe { get; } = new MdePositionsType[] { MdePositionsType.Artikel };
		public static MdePositionsType[] PosTypesArtVeInv { get; } = new MdePositionsType[] { MdePositionsType.Artikel };
#endif
#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls PosTypesSetZiellagerplatz
		public static MdePositionsType[] PosTypesSetZiellagerplatz { get; } = new MdePositionsType[] { MdePositionsType.SetZiellagerplatz };
#endif
#if OTHER_VERSION // MdePositionsType.NoSelection exists nowhere; the lines without an article are Titel, Zwischensumme and Text
		public static MdePositionsType[] PosTypesNoSelection { get; } = new MdePositionsType[] { MdePositionsType.NoSelection };
#else
		public static MdePositionsType[] PosTypesNoSelection { get; } = new MdePositionsType[] { MdePositionsType.Titel, MdePositionsType.Zwischensumme, MdePositionsType.Text };
#endif

		/// <summary>
		/// Numeric kinds of production feedback, kept as short constants rather than an enum so
		/// they compare directly with stored short values.
		/// </summary>
		public static class PpsRueckmeldungsTyp
		{
			public const short RueckmeldungsTypArbeitsplatz = 1;
			public const short RueckmeldungsTypMaterial = 2;
			public const short RueckmeldungsTypKosten = 3;
			public const short RueckmeldungsTypFremdfertigung = 4;
			public const short RueckmeldungsTypStillStand = 5;
			public const short RueckmeldungsTypFertigmeldung = 6;
			public const short RueckmeldungsTypVerschnitt = 7;
			public const short RueckmeldungsTypWerkzeug = 8;
		}

		/// <summary>
		/// None leaves memo data alone; Clear and ClearDatabase differ in whether stored data is
		/// also removed.
		/// </summary>
		public enum ClearMemoMode 
		{
			None = 0,
			Clear = 1,
			ClearDatabase = 2
		};
	}
}
