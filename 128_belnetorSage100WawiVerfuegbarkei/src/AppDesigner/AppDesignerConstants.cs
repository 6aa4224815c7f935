/*
 * Holds string constants for the names of context-menu functions and for the data-structure fields
 * those functions read and write, grouped in nested structs by screen or structure. The structs
 * hold only const members, so they serve as named groups and carry no data. Most context-menu
 * values equal their constant names, and most field values add a shared prefix.
 * Lizenzpruefung.Execute switches on the same text as three of the menu values but writes them as
 * literals, so the two places must change together. Because const values are compiled into the
 * code that uses them, every assembly that reads a constant must be rebuilt after its value
 * changes.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.AppDesigner
{
    public static class AppDesignerConstants
    {
        /// <summary>
        /// Each value is a function name. The two license values and
        /// Mandanteneinstellungen.Lizensierung are the strings that Lizenzpruefung.Execute switches
        /// on.
        /// </summary>
        public struct ContextMenus
        {
            /// <summary>
            /// This is the same text as the "LizenzpruefungPps" case label in
            /// Lizenzpruefung.Execute.
            /// </summary>
            public struct FaBelegErfassungPositionen { public const string LizenzpruefungPps = "LizenzpruefungPps"; }
            /// <summary>
            /// The value "SecurityLicenseEdit" does not match the constant name. It is the case in
            /// Lizenzpruefung.Execute that leads to LicenseEdit.
            /// </summary>
            public struct Mandanteneinstellungen { public const string Lizensierung = "SecurityLicenseEdit"; }
            public struct VkBelegErfassung
            {
                public const string LieferterminVerschiebung = "LieferterminVerschiebung";
                public const string LieferterminUebernehmenBelnetor = "LieferterminUebernehmenBelnetor";
                public const string FixterminAendern = "FixterminAendern";
                public const string ValidateLieferterminCheck = "ValidateLieferterminCheck";
                public const string ValidateLieferterminPrepare = "ValidateLieferterminPrepare";
                public const string OCDateAendern = "OCDateAendern";
            }


            public struct VkBelegPositionenErfassung
            {
                /// <summary>
                /// Lizenzpruefung.Execute puts this value and
                /// FaBelegErfassungPositionen.LizenzpruefungPps under one case label, so both run
                /// the same license check.
                /// </summary>
                public const string LizenzpruefungVerkauf = "LizenzpruefungVerkauf";
                public const string LieferterminFixieren = "LieferterminFixieren";
                /// <summary>
                /// The value ends in upper-case "VP" while the constant name ends in "Vp". A
                /// case-sensitive comparison must use the value exactly as written.
                /// </summary>
                public const string RecalcMengeVp = "RecalcMengeVP";

                // DialogVerfuegbarkeit
                public const string DialogVerfuegbarkeitValidate = "DialogVerfuegbarkeitValidate";
                public const string DialogVerfuegbarkeitPrepare = "DialogVerfuegbarkeitPrepare";
                public const string DialogVerfuegbarkeitUebernahme = "DialogVerfuegbarkeitUebernahme";
                public const string DialogVerfuegbarkeitNullmenge = "DialogVerfuegbarkeitNullmenge";
                public const string DialogVerfuegbarkeitGetCancelValue = "DialogVerfuegbarkeitGetCancelValue";
                public const string DialogVerfuegbarkeitDeletePosition = "DialogVerfuegbarkeitDeletePosition";
                public const string DialogVerfuegbarkeitSetStandardLiefertermin = "DialogVerfuegbarkeitSetStandardLiefertermin";
                public const string DialogVerfuegbarkeitCreateBedarfsdecker = "DialogVerfuegbarkeitCreateBedarfsdecker";
                public const string DialogVerfuegbarkeitNextSelectedPosition = "DialogVerfuegbarkeitNextSelectedPosition";
            }
        }



        /// <summary>
        /// Field names used in the data structures. Most values carry the prefix "Belnetor", so
        /// they do not always equal the constant name.
        /// </summary>
        public struct Datenstrukturen
        {
            public struct VkBeleg
            {
                public const string VerfuegbarkeitWarningAfterSave = "BelnetorVerfuegbarkeitWarningAfterSave";
                public const string VerfuegbarkeitMenuValidateLieferterminFlag = "BelnetorVerfuegbarkeitMenuValidateLieferterminFlag";
                /// <summary>
                /// This has the same string as VkBelegPosition.VerfuegbarkeitCheckAfterTransform,
                /// so the document and its positions use one field name.
                /// </summary>
                public const string VerfuegbarkeitCheckAfterTransform = "BelnetorVerfuegbarkeitCheckAfterTransform";
            }

            public struct VkBelegPosition
            {
                public const string VerfuegbarkeitMenuFixterminGeaendertFlag = "BelnetorVerfuegbarkeitMenuFixterminGeaendertFlag";

                /// <summary>
                /// The value reads "BelnetorDialogVerfuegbarkeitValidate", with the words in a
                /// different order from the constant name.
                /// </summary>
                public const string VerfuegbarkeitDialogValidate = "BelnetorDialogVerfuegbarkeitValidate";

                public const string VerfuegbarkeitNachlieferungKunde = "BelnetorVerfuegbarkeitNachlieferungKunde";
                public const string VerfuegbarkeitNachlieferungArtikel = "BelnetorVerfuegbarkeitNachlieferungArtikel";
                public const string VerfuegbarkeitArtikelnummer = "BelnetorVerfuegbarkeitArtikelnummer";
                public const string VerfuegbarkeitAuspraegungID = "BelnetorVerfuegbarkeitAuspraegungID";
                public const string VerfuegbarkeitMatchcode = "BelnetorVerfuegbarkeitMatchcode";
                public const string VerfuegbarkeitMenge = "BelnetorVerfuegbarkeitMenge";
                public const string VerfuegbarkeitLiefertermin = "BelnetorVerfuegbarkeitLiefertermin";
                public const string VerfuegbarkeitLieferterminSelected = "BelnetorVerfuegbarkeitLieferterminSelected";
                /// <summary>
                /// The constant name spells "Geandert" but the value spells "Geaendert", so search
                /// by the value when looking for this field.
                /// </summary>
                public const string VerfuegbarkeitIstLieferterminGeandert = "BelnetorVerfuegbarkeitIstLieferterminGeaendert";
                public const string VerfuegbarkeitIstManuell = "BelnetorVerfuegbarkeitIstManuell";

                public const string VerfuegbarkeitPositionDelete = "BelnetorVerfuegbarkeitPositionDelete";
                /// <summary>
                /// The value puts "Dialog" after "Verfuegbarkeit", and so does VerfuegbarkeitCancel
                /// below. Neither value matches its constant name word for word.
                /// </summary>
                public const string VerfuegbarkeitCancelValue = "BelnetorVerfuegbarkeitDialogCancelValue";
                public const string VerfuegbarkeitCancel = "BelnetorVerfuegbarkeitDialogCancel";
                public const string VerfuegbarkeitSetStandardLiefertermin = "BelnetorVerfuegbarkeitSetStandardLiefertermin";

                public const string VerfuegbarkeitInfotextHeader = "BelnetorVerfuegbarkeitInfotextHeader";
                public const string VerfuegbarkeitInfotextAnnahmeschluss = "BelnetorVerfuegbarkeitInfotextAnnahmeschluss";
                public const string VerfuegbarkeitBelegPosInfo = "BelnetorVerfuegbarkeitBelegPosInfo";

                public const string VerfuegbarkeitBedarfsdeckerLiefertermin = "BelnetorVerfuegbarkeitBedarfsdeckerLiefertermin";
                public const string VerfuegbarkeitBedarfsdeckerMenge2Reduce = "BelnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce";
                public const string VerfuegbarkeitBedarfsdeckerModus = "BelnetorVerfuegbarkeitBedarfsdeckerModus";
                /// <summary>
                /// This field holds the request whose inner field names are listed in
                /// VkBelegPositionBedarfsDeckerRequest. Unlike the other Bedarfsdecker constants,
                /// this one spells "BedarfsDecker" with a capital D.
                /// </summary>
                public const string VerfuegbarkeitBedarfsDeckerRequest = "BelnetorVerfuegbarkeitBedarfsDeckerRequest";
                public const string VerfuegbarkeitArtikelBestellArtikel = "BelnetorVerfuegbarkeitArtikelBestellArtikel";
                public const string VerfuegbarkeitArtikelFertigungArtikel = "BelnetorVerfuegbarkeitArtikelFertigungArtikel";
                /// <summary>
                /// The value omits "Verfuegbarkeit". It is "BelnetorMengeVerfuegbarHeute".
                /// </summary>
                public const string VerfuegbarkeitMengeVerfuegbarHeute = "BelnetorMengeVerfuegbarHeute";
                /// <summary>
                /// The value equals VkBeleg.VerfuegbarkeitCheckAfterTransform.
                /// </summary>
                public const string VerfuegbarkeitCheckAfterTransform = "BelnetorVerfuegbarkeitCheckAfterTransform";

                public const string VerfuegbarkeitBedarfsdeckerFAUnterbaugruppen = "BelnetorVerfuegbarkeitBedarfsdeckerFAUnterbaugruppen";
                public const string VerfuegbarkeitBedarfsdeckerFALosgroesse = "BelnetorVerfuegbarkeitBedarfsdeckerFALosgroesse";
                public const string VerfuegbarkeitBedarfsdeckerFAEinlasten = "BelnetorVerfuegbarkeitBedarfsdeckerFAEinlasten";
                /// <summary>
                /// The value stops at "Kapazitaetsbel", so it is shorter than the constant name.
                /// </summary>
                public const string VerfuegbarkeitBedarfsdeckerFAKapazitaetsbelegung = "BelnetorVerfuegbarkeitBedarfsdeckerFAKapazitaetsbel";
            }


            /// <summary>
            /// Field names inside the request structure itself, without the "Belnetor" prefix.
            /// </summary>
            public struct VkBelegPositionBedarfsDeckerRequest
            {
                public const string IstErledigt = "IstErledigt";
                /// <summary>
                /// This name has no prefix, so it names a field inside the request, not the
                /// position field VkBelegPosition.VerfuegbarkeitBedarfsdeckerModus.
                /// </summary>
                public const string BedarfsdeckerModus = "BedarfsdeckerModus";
            }


            /// <summary>
            /// Column names of the availability rows, without the "Belnetor" prefix. Constant names
            /// add "Verfuegbarkeit", but the values do not.
            /// </summary>
            public struct VkBelegPositionVerfuegbarkeit
            {
                public const string VerfuegbarkeitDatum = "Datum";
                public const string VerfuegbarkeitBestand = "Bestand";
                public const string VerfuegbarkeitProduzierbar = "Produzierbar";
                public const string VerfuegbarkeitVerfuegbar = "Verfuegbar";
                public const string VerfuegbarkeitMengeneinheit = "Mengeneinheit";
                public const string VerfuegbarkeitDezimalstellen = "Dezimalstellen";
            }
        }
    }
}
