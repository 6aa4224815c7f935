#nullable enable
using System.Data.SqlTypes;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Pps;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Integration.Pps
{
	/// <summary>
	/// Numeric values are fixed by the meaning 0 article-based, 1 always at the location, 2
	/// location settings; keep them stable if they are stored or compared as integers.
	/// </summary>
	public enum RetrogradBuchenModus
	{
		/// <summary>
		/// Artikelbezogen
		/// </summary>
		Artikelbezogen = 0,
		/// <summary>
		/// Standort Immer retrograd buchen
		/// </summary>
		StandortImmerRetrogradBuchen = 1,
		/// <summary>
		/// Standorteinstellungen berücksichtigen
		/// </summary>
		StandortArtikelbezogen = 2,
		// names of 021 (GesamtFmRetrograd)
		Artikelstamm = Artikelbezogen,
		ImmerGesamtFM = StandortImmerRetrogradBuchen,
		StandortFaGruppe = StandortArtikelbezogen
	}
	
	/// <summary>
	/// Field names here must match the custom field names in the database exactly, since they are
	/// looked up by string.
	/// </summary>
	public static class ArtikelUserFields
	{
		/// <summary>
		/// Customfield in Artikel, Seite Einstellungen, Bereich "Retrograd buchen". 
		/// </summary>
		public const string UserRetrogradBuchen = "USER_RetrogradBuchen";
	}

	/// <summary>
	/// Custom field names on production orders; renaming a constant's value breaks reads and writes
	/// of existing data.
	/// </summary>
	public static class FaUserFields
    {
        /// <summary>
        /// Stored under the name USER_Reihenfolge; the constant name and the field name must stay
        /// in step.
        /// </summary>
        public const string UserReihenfolge = "USER_Reihenfolge";

        /// <summary>
        /// Bildschirmsperrstatus im Sage-OL: 0 Erfassung;1 Warte auf Durchführung;2 In Korrektur;3 Tritt in Kraft; 4 Aktuell; 5 Geschlossen; 6 Im Test 
        /// </summary>
        public const string UserSperrstatus = "USER_Sperrstatus";

        /// <summary>
        /// Kennzeichen für die Quelle der FA (geladen von Belegscan 0/1, oder manuell auf Joberfassung off/on, oder erstellt aus Materialbedarfsplanung mrp) 
        /// </summary>

        public const string UserFaBelIdSource = "USER_SourceBelID";

        /// <summary>
        /// Welche fremdefische Fertigungsmenge wurde vor der Zusatzbuchung des PAV-Modul für retrograde Abbuchungen gemeldet wurde. 
        /// </summary>

        public const string UserFertigungsmengeAlt = "USER_FertigungsmengeAlt";

        /// <summary>
        /// Abweichender Sollendtermin inklusive Pufferzeit 
        /// </summary>

        public const string UserSollendterminInklPuffer = "USER_SollendterminInklPuffer";

        /// <summary>
        /// Abweichender Sollstarttermin inklusive Pufferzeit 
        /// </summary>

        public const string UserSollstartterminInklPuffer = "USER_SollstartterminInklPuffer";

        /// <summary>
        /// Der Standort in dem die Fertigung gefertigt wird.
        /// </summary>
        public const string UserStandort = "USER_Standort";

		/// <summary>
		/// Ist Menge gesamt FM
		/// </summary>
		public const string UserIstMengeGesamtFm = "USER_IstMengeGesamtFM";
    }

    /// <summary>
    /// Custom field names on production feedback records; values are matched as strings, so case
    /// and spelling matter.
    /// </summary>
    public static class RmUserFields
    {
        /// <summary>
        /// Identifiziert die RMs, welche aus der Gesamt-FM-Meldung resultieren 
        /// </summary>
        public const string UserGesamtFmBatchId = "USER_BatchId";

        /// <summary>
        /// Identifiziert die RMs, welche in der Gesamt-FM verwendet wurden, ohne Bezug zu aktuellem Vorgang -> ähnlich Fertigmeldung 
        /// </summary>
        public const string UserIstVerwendetInGesamtFm = "USER_IstVerwendetInGesamtFM";

        /// <summary>
        /// Komponentenverbrauch; Retrograder Verbrauch; Retrograder Verbrauch und Beenden; Variante Offman; Personalzeit; Retrograden Verbrauch für Heftung und beenden 
        /// </summary>
        public const string UserRueckmeldungArt = "USER_RueckmeldungArt";

        /// <summary>
        /// Mengenbezogene Netto-Fertigungszeit oder Mengenbezogene Rüstzeit 
        /// </summary>
        public const string UserErfassungsTyp = "USER_ErfassungsTyp";

        /// <summary>
        /// Kennzeichen, ob die Rückmeldung aus einer Nachstellung resultiert 
        /// </summary>
        public const string UserNachstellung = "USER_Nachstellung";

        /// <summary>
        /// Greift bei einer zusätzlichen Komponentenbuchung, welche ohne ProduktionPAV (ggf. ungeplant) erfasst wird, den hinterlegten Leistungsgrad ab.
        /// </summary>
        public const string UserLeistungsgrad = "USER_Leistungsgrad";

        /// <summary>
        /// Berechnet die reale Rüstzeit aus der Differenz von Ist-Summer Ende - Ist-Summen Beginn in Minuten 
        /// </summary>
        public const string UserIstRuesten = "USER_IstRuesten";

        /// <summary>
        /// Zusätzlicher Verbrauch bei der Zwischenmeldung wird im Eingabefeld "Zusätzlichen Verbrauch dieser Stückzahl buchen" gebucht.
        /// </summary>
        public const string UserIstZusatzVerbrauch = "USER_IstZusatzVerbrauch";
    }

    /// <summary>
    /// Values 1 and 2 can be combined as flags: FertigmeldungUndBeenden equals Fertigmeldung plus
    /// Beenden, so keep 3 as their sum.
    /// </summary>
    public enum RetrogradeMaterialentnahme
    {
        Keine = 0,
        Fertigmeldung = 1,
        Beenden = 2,
        FertigmeldungUndBeenden = 3,
        Bestand = 4,
    }
}
