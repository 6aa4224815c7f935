using System.Windows.Forms;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Zusatzkosten
{
    ///<summary>
    /// Definition verschiedener Aufzählungstypen.
    /// Die Aufzählungstypen können für Programmschalter verwendet werden.
    ///</summary>
    public static class ZkEnum
    {
        /// <summary>
        /// Zusatzkosten APPs
        /// </summary>
        public enum SecurityApps
        {
            /// <summary>
            /// These are explicit numeric codes, so keep the values when adding or reordering
            /// entries.
            /// </summary>
            SecurityAppUnknown = 0,
            SecurityAppZusatzkostenPreiskalkulation = 10,
            SecurityAppZusatzkostenBelegzuordnung = 45,
            SecurityAppChargenkosten = 68
        }

        /// <summary>
        /// Mandanteneigenschaften
        /// </summary>
        public enum MandantenEigenschaften
        {
            /// <summary>
            /// This is an explicit key for a client property. Changing it would stop the stored
            /// setting from being found.
            /// </summary>
            BelegzuordnungSpeichernMethode = 250204501,
        }

        /// <summary>
        /// Alternative Speicherung von Belegzuordnungen
        /// </summary>
        public enum BelegzuordnungSpeichernMethoden
        {
            // Speichern über die normale OL-Belegschnittstelle.
            Standard = 0,
            // Speichern ohne Belegzuordnung. Kein Event BelegBearbeiten etc.
            DoNotUseBelegSaveMethod = 1,
        }

        /// <summary>
        /// Werte für die Schaltung der Eigenschaften der Felder zum Erfassen von Zusatzkosten in der Belegerfassung
        /// </summary>
        public enum ZusatzkostenBelegartModus
        {
            /// <summary>
            /// These values control the visibility of the cost field in document entry and whether
            /// the cost dialog is shown before saving.
            /// </summary>
            BelegartOhneZusatzkosten = 0,               //das Feld ist unsichtbar
            Kein = BelegartOhneZusatzkosten,
            Off = BelegartOhneZusatzkosten,
            BelegartMitZusatzkostenDialogOptional = 1,  //das Feld ist sichtbar, es wird auch kein Dialog zum Speichern von Zusatzkosten gezeigt
            BelegartMitZusatzkostenDialogBeforeSave = 2 //das Feld ist sichtbar, der Dialog zum Speichern von Zusatzkosten wird vor dem Speichern des Belegs gezeigt
        }


        /// <summary>
        /// Enumeration, um die Rückstellung für Belegpositionen zu aktivieren
        /// </summary>
        public enum ZusatzkostenBelegartRueckstellungenModus
        {
            /// <summary>
            /// Belegposition kann keine Rückstellungen machen
            /// </summary>
            BelegartOhneRueckstellungen = 0,
            /// <summary>
            /// Belegposition kann Rückstellungen machen
            /// </summary>
            BelegartMitRueckstellungen = 1,
            /// <summary>
            /// Belegposition kann Rückstellungen machen
            /// </summary>
            BelegartMitFibuRueckstellungen = 2,
        }

        /// <summary>
        /// Umlageverfahren
        /// </summary>
        public enum ZusatzkostenUmlageverfahren
        {
            /// <summary>
            /// The values are explicit and have a gap at 5. New methods need unused numbers, and
            /// existing numbers must not be renumbered.
            /// </summary>
            KeineUmlage = 0,
            UmlageNachWert = 1,
            UmlageNachGewicht = 2,
            UmlageNachVEAnzahl = 3,
            UmlageNachVEGewicht = 4,
            UmlageNachVELademeter = 6,
            UmlageNachMenge = 7,
            UmlageNachMengeBasis = 8,
            UmlageNachMengeVerkauf = 9
        }

        /// <summary>
        /// Preisfindungsmethode
        /// </summary>
        public enum ZusatzkostenPreisfindung
        {
            /// <summary>
            /// This selects how cost prices are found: by account, by shipping method and delivery
            /// terms, or not at all.
            /// </summary>
            KeinePreisfindung = 0,
            NachKonto = 1,
            NachVersandartLieferbedingung = 2
        }

        public enum ZusatzkostenZuordnungsarten
        {
            /// <summary>
            /// This is the value passed as Zuordnungsart when filtering abaFaBelegeZusatzkosten, so
            /// the numbers must stay stable.
            /// </summary>
            KeineZuordnung=0,
            BelegZuBeleg=1,
            BelegZuFa=2,
            BelegZuChargenkosten=3,
            // cost types without an assignment are calculated and added automatically
            Unbestimmt = KeineZuordnung,
            Automatisch = KeineZuordnung
        }

        public enum ZusatzkostenBelegartWirkung
        {
            /// <summary>
            /// The signed values -1, 0 and 1 give the direction of the document type's effect.
            /// </summary>
            KeineWirkung = 0,
            Positiv = 1,
            Negativ = -1
        }

        public enum SaveMode
        {
            Standard = 0,
            Archive = 1,
            Datenbank = Standard,
            Archiv = Archive
        }

        /// <summary>
        /// Zusatzkosten Editiermöglichkeit
        /// </summary>
        public enum ZusatzkostenAenderung
        {
            /// <summary>
            /// Selects which part of a cost entry may be edited. The numeric values are explicit,
            /// so keep them stable.
            /// </summary>
            KeineAenderung = 0,
            Prozentsatz = 1,
            Betrag = 2,
            GesamtBetrag = 3,
            Kostenart = 4,
            Bezeichnung=5,
            Kreditior = 6,
            SplitBetrag = 7

        }
    }
}
