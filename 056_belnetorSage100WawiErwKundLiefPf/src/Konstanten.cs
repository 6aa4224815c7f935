/*
 * Holds the constants shared by this module's data classes: the security app id and licence flags,
 * table and user-field names, and enums for message modes and text-block account modes and
 * sources. It also holds the Klasse and names used for e-mail text blocks and their placeholders.
 * Several values are written into SQL built elsewhere, such as Klasse 30042 and the
 * TextBausteinQuellen choice, so changing one changes which rows are read.
 */
using System;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege
{
    public static class Konstanten
    {
        public struct Security
        {
            public enum SecurityApps
            {
                None,
                /// <summary>
                /// StammdatenData casts this value to int (42) when it reads Laendergruppen. None
                /// stays 0.
                /// </summary>
                ErwKundLiefPflege = 42,
            };

            public const string SecurityAppName = "Erweiterte Kunden- und Lieferanten-Pflege";
            public const short SecurityAppRevision = 3;
            public const Boolean SecurityAppSupportsLightVersion = false;
            public const Boolean SecurityAppClientLic = false;
        }

        public struct TabellenNamen
        {
            public const string KontoArtikel = "abaKontoArtikel";
            public const string KontoArtikelModus = "abaKontoArtikelModus";
            public const string KontoArtikelModusRechte = "abaKontoArtikelModusRechte";
            /// <summary>
            /// Same text as the Table constant in TmpBelegeKontoArtikelData, which keeps its own
            /// copy of the name.
            /// </summary>
            public const string AbaTmpBelegeKontoArtikel = "abaTmpBelegeKontoArtikel";
        }

        public struct Benutzerfelder
        {
            public struct Belegarten
            {
                public const string UserKundenLiefArtikelPruefen = "USER_KundenLiefArtikelPruefen";
            }
        }

        #region enums

        /// <summary>
        /// Each value is its own bit, so modes combine. Meldung | EMailVersand is 3, and adding
        /// UmwandelnInTextposition gives 7. The values are stored as short.
        /// </summary>
        [Flags]
        public enum KontoArtikelMeldungModes : short
        {
            Meldung = 1,
            EMailVersand = 2,
            UmwandelnInTextposition = 4,
        }

        /// <summary>
        /// Decides whose account selects the text blocks in TextbausteineData: the Auftraggeber
        /// (A0Konto) or the Rechnungsempfaenger. EK documents use A0Konto in both modes.
        /// </summary>
        public enum TextbausteineKundenModes
        {
            TextbausteineKundenModeAuftraggeber = 0,
            TextbausteineKundenModeRechnungsempfaenger = 1,
        }

        public enum TextBausteinAuswahldialogResults
        {
            Standard = 0,
            UebernahmeAusVorbeleg = 1,
            StandardUndUebernahmeAusVorbeleg = 2,   // bei Diskrepanzen nimmt er die Textbausteine aus dem Vorbeleg
            Keine = 3,
        }

        /// <summary>
        /// Chooses what BelegTextbausteineKontoSelectCommand sends: Wawi reads the document-type
        /// links, Belnetor reads the account assignments, and WawiUndBelnetor reads the UNION of
        /// both.
        /// </summary>
        public enum TextBausteinQuellen
        {
            Wawi = 0,
            Belnetor = 1,
            WawiUndBelnetor = 2,
            // names the GARRITIX handler (137) passes: texts taken without the selection dialog and automatic
            // texts from the master data, both from every source
            OhneAuswahldialog = WawiUndBelnetor,
            /// <summary>
            /// All three names share the value 2. ToString on that value can therefore return any
            /// of them, and a switch may list only one of them as a case label.
            /// </summary>
            Artikelstamm = WawiUndBelnetor
        }

        public enum TextBausteinPosition
        {
            BelegKopf = 1,
            BelegFuss = 2,
            Position = 3
        }

        public enum GelangensbestaetigungModus
        {
            AlleBelege = 0,
            NichtGedruckteBelege = 1,
        };
        #endregion enums

        #region GARRITIX
        public struct GarritixDefinitionen
        {
            public const string GarritixKontoArtikelValidate = "belnetorErwKundLiefPflegeKontoArtikelValidate";
        }

        public struct GarritixProperties
        {
            public const string GarritixKontoArtikelValidationIdText = "belnetorErwKundLief_KtoArtikelValidationIdText";
            public const string GarritixBelegKtoArtikelErfassungsId = "belnetorErwKundLief_BelegKtoArtikelErfassungsId";
        }
        #endregion GARRITIX

        #region MailVersand

        public struct MailVersandTexte
        {
            public const short VerursacherTyp = 1;
            public const string VerursacherBezeichnung = "Kunden-/Lieferanten-Pflege - Validierung";


            public const short KlasseKtoArtikelEmailTexte = 30042;
            /// <summary>
            /// Matched case-insensitively against ELBELORTextbausteine.Textbaustein.
            /// </summary>
            public const string TextbausteinKtoArtikelEmailBetreff = "KtoArtikel - EmailBetreff";
            /// <summary>
            /// The only other name that method keeps. It is compared the same way as the subject.
            /// </summary>
            public const string TextbausteinKtoArtikelEmailText = "KtoArtikel - EmailText";
        }

        /// <summary>
        /// Placeholder names for the validation e-mails. Each name is an object or table prefix, an
        /// underscore and a field.
        /// </summary>
        public struct KontoArtikelMailVersandPlatzhalter
        {
            public const string AbaKontoArtikelId = "abaKontoArtikel_ID";
            public const string AbaKontoArtikelModus = "abaKontoArtikel_Modus";
            public const string BelegA0Empfaenger = "Beleg_A0Empfaenger";
            public const string BelegA0Name1 = "Beleg_A0Name1";
            public const string BelegA0Name2 = "Beleg_A0Name2";
            public const string BelegA1Land = "Beleg_A1Land";
            public const string BelegPositionArtikelnummer = "BelegPosition_Artikelnummer";
            public const string BelegPositionArtikelgruppe = "BelegPosition_Artikelgruppe";
            public const string BelegPositionBezeichnung1 = "BelegPosition_Bezeichnung1";
            public const string BelegPositionBezeichnung2 = "BelegPosition_Bezeichnung2";
        }

        #endregion MailVersand
    }
}
