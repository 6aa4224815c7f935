// The folder's string resources: the first commit uses Resources.X with no designer and no .resx; the texts are
// written from the key names (German, as the rest of the folder's messages).
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Properties
{
    /// <summary>
    /// Each property returns a fixed German text. The {n} markers are string.Format slots, so a
    /// caller must pass at least as many arguments as the highest index plus one, or formatting
    /// throws.
    /// </summary>
    public static class Resources
    {
        public static string ErrArtikelHatOCDate => "Der Artikel hat einen Annahmeschluss; andere Positionen liefern früher.";
        /// <summary>
        /// Takes three arguments: article, position and a trailing text.
        /// </summary>
        public static string ErrBelegPositionMengeNichtVerfuegbarAbf => "Artikel {0}, Position {1}: Menge nicht verfügbar. {2}";
        /// <summary>
        /// Takes five arguments; {3} is the quantity and {4} a trailing text.
        /// </summary>
        public static string ErrBelegPositionMengeNichtVerfuegbarPps => "Artikel {0}, Position {1}, Ressource {2}: Menge {3} nicht verfügbar. {4}";
        /// <summary>
        /// Takes two arguments: position and a trailing text.
        /// </summary>
        public static string ErrFertigungsauftragEinlasten => "Position {0}: Fertigungsauftrag kann nicht eingelastet werden. {1}";
        /// <summary>
        /// Takes one argument, the failure text.
        /// </summary>
        public static string ErrFertigungsauftragErzeugenLoeschenAendern => "Fertigungsauftrag erzeugen, löschen oder ändern fehlgeschlagen: {0}";
        /// <summary>
        /// Takes three arguments: producible quantity, article and the quantity needed.
        /// </summary>
        public static string ErrMengeProduzierbarX0ArtikelX1NichtAusreichendX2 => "Produzierbare Menge {0} (Artikel {1}) reicht nicht für {2}.";
        public static string ErrPrimaveraArtikelNichtImProgramm => "Artikel nicht im Programm.";
        public static string ErrPrimaveraArtikelNichtLieferbarNichtImProgramm => "Artikel nicht lieferbar, nicht im Programm.";
        /// <summary>
        /// These progress texts come in pairs, a Prepare step and an Execute step.
        /// </summary>
        public static string InfoProcessingVerfuegbarkeitLiefererminVerschiebungExecute => "Liefertermine verschieben: Belege werden gespeichert";
        public static string InfoProcessingVerfuegbarkeitLiefererminVerschiebungPrepare => "Liefertermine verschieben: Positionen werden geprüft";
        public static string InfoProcessingVerfuegbarkeitMengeHeuteExecute => "Menge heute: Bestände werden gespeichert";
        public static string InfoProcessingVerfuegbarkeitMengeHeutePrepare => "Menge heute: Artikel werden gelesen";
        public static string InfoProcessingVorbestellbelege => "Vorbestellbelege werden verarbeitet";
        public static string ErrBelegPositionLiefertermineVerschiedenOhneNachlieferung => "Die Positionen haben verschiedene Liefertermine, der Kunde erlaubt aber keine Nachlieferung.";
        /// <summary>
        /// Takes two arguments that are joined after the colon.
        /// </summary>
        public static string InfoTextNichtVerfuegbar => "Nicht verfügbar: {0} {1}";
        public static string InfoTextNichtVerfuegbarNeuBestellen => "Die Menge wird neu bestellt.";
        public static string InfoTextVKBelegPosChargenrein => "Chargenrein lieferbar.";
        public static string InfoTextVkBelegPosAnaMerkmaleKto => "Analysenmerkmale des Kunden beachten.";
        public static string InfoTextVkBelegPosSplitPos => "Position wurde geteilt.";
    }
}
