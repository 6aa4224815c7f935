// The folder's string resources: the first commit uses Resources.X with no designer and no .resx; the texts are
// written from the key names (German, as the rest of the folder's messages).
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Properties
{
    internal static class Resources
    {
        internal static string ErrArtikelHatOCDate => "Der Artikel hat einen Annahmeschluss; andere Positionen liefern früher.";
        internal static string ErrBelegPositionMengeNichtVerfuegbarAbf => "Artikel {0}, Position {1}: Menge nicht verfügbar. {2}";
        internal static string ErrBelegPositionMengeNichtVerfuegbarPps => "Artikel {0}, Position {1}, Ressource {2}: Menge {3} nicht verfügbar. {4}";
        internal static string ErrFertigungsauftragEinlasten => "Position {0}: Fertigungsauftrag kann nicht eingelastet werden. {1}";
        internal static string ErrFertigungsauftragErzeugenLoeschenAendern => "Fertigungsauftrag erzeugen, löschen oder ändern fehlgeschlagen: {0}";
        internal static string ErrMengeProduzierbarX0ArtikelX1NichtAusreichendX2 => "Produzierbare Menge {0} (Artikel {1}) reicht nicht für {2}.";
        internal static string ErrPrimaveraArtikelNichtImProgramm => "Artikel nicht im Programm.";
        internal static string ErrPrimaveraArtikelNichtLieferbarNichtImProgramm => "Artikel nicht lieferbar, nicht im Programm.";
        internal static string InfoProcessingVerfuegbarkeitLiefererminVerschiebungExecute => "Liefertermine verschieben: Belege werden gespeichert";
        internal static string InfoProcessingVerfuegbarkeitLiefererminVerschiebungPrepare => "Liefertermine verschieben: Positionen werden geprüft";
        internal static string InfoProcessingVerfuegbarkeitMengeHeuteExecute => "Menge heute: Bestände werden gespeichert";
        internal static string InfoProcessingVerfuegbarkeitMengeHeutePrepare => "Menge heute: Artikel werden gelesen";
        internal static string InfoTextNichtVerfuegbar => "Nicht verfügbar: {0} {1}";
        internal static string InfoTextNichtVerfuegbarNeuBestellen => "Die Menge wird neu bestellt.";
        internal static string InfoTextVKBelegPosChargenrein => "Chargenrein lieferbar.";
        internal static string InfoTextVkBelegPosAnaMerkmaleKto => "Analysenmerkmale des Kunden beachten.";
        internal static string InfoTextVkBelegPosSplitPos => "Position wurde geteilt.";
    }
}
