/*
 * Collects the string keys the add-in uses for context-menu functions, for the parameters that
 * open the Preisherkunft editor, and for the field names of data structures and document records.
 * Nested structs act only as groupings; none has instance members. AppLibrarySecurity.Execute
 * compares its FunctionName against two of these keys to pick a license action, so the values, not
 * the member names, must agree with the callers. Every member is const, so each value is copied
 * into calling assemblies at compile time, and a changed value reaches them only after they are
 * rebuilt.
 */
namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.AppDesigner
{
    public static class AppDesignerConstants
    {
        /// <summary>
        /// Keys under ContextMenus are function names and parameter names; the two license keys are
        /// the ones matched in AppLibrarySecurity.Execute.
        /// </summary>
        public struct ContextMenus
        {
            public struct Mandanteneinstellungen
            {
                /// <summary>
                /// AppLibrarySecurity.Execute routes this function name to LicenseEdit; the value
                /// carries no Belnetor prefix, and changing it stops that route from matching.
                /// </summary>
                public const string Lizensierung = "SecurityLicenseEdit";
            }

            public struct VkBelegErfassung
            {
                public const string DummyRoundTrip = "BelnetorKonditionenDummyRoundTrip";
                /// <summary>
                /// Unlike most keys here, this value has no "BelnetorKonditionen" prefix; keep it
                /// exactly as it stands.
                /// </summary>
                public const string BelegPreparePreisherkunft = "BelegPreparePreisherkunft";
                public const string BelegPreisherkunftUebernehmen = "BelnetorKonditionenBelegPreisherkunftUebernehmen";
                public const string BelnetorKonditionenReInitKonditionen = "BelnetorKonditionenReInitKonditionen";
                public const string BelnetorKonditionenPreisBelegdatum = "BelnetorKonditionenPreisBelegdatum";
                public const string BelnetorKonditionenPreisLiefertermin = "BelnetorKonditionenPreisLiefertermin";
                public const string BelnetorKonditionenPrepareVkBeleg = "BelnetorKonditionenPrepareVkBeleg";
                public const string BelnetorKonditionenReInitStaffelKonditionen = "BelnetorKonditionenReInitStaffelKonditionen";
            }

            public struct VkBelegPositionenErfassung
            {
                //Lizenzprüfung Verkauf
                public const string LizenzpruefungVerkauf = "BelnetorKonditionenLizenzpruefungVerkauf";
                public const string PositionMengeChanged = "BelnetorKonditionenPositionMengeChanged";
                public const string PositionEinzelpreisChanged = "BelnetorKonditionenPositionEinzelpreisChanged";
                public const string PositionRabattChanged = "BelnetorKonditionenPositionRabattChanged";
                /// <summary>
                /// Like BelegPreparePreisherkunft in VkBelegErfassung, this value has no
                /// BelnetorKonditionen prefix, while its PreisherkunftUebernehmen neighbour has
                /// one; keep it exactly as it stands.
                /// </summary>
                public const string PositionPreparePreisherkunft = "PositionPreparePreisherkunft";
                public const string PositionPreisherkunftUebernehmen = "BelnetorKonditionenPositionPreisherkunftUebernehmen";
            }

            public struct VkBelegUndPositionenErfassung
            {
                public const string PreisherkunftOpenDataEditPart = "BelnetorKonditionenPreisherkunftOpenDataEditPart";

            }

            public struct PreisherkunftEdi
            {
                /// <summary>
                /// The German member names carry the English values "Save" and "Cancel", so search
                /// by value when tracing where these are matched.
                /// </summary>
                public const string Speichern = "Save";
                public const string Verwerfen = "Cancel";
            }
            /// <summary>
            /// MitPosInfo and NurLesen have the same values as the fields of the same names in
            /// Datenstrukturen.PreisherkunftErfassung; changing one set without the other makes
            /// them differ.
            /// </summary>
            public struct PreisherkunftOpenParameter
            {
                public const string Action = "Action";
                public const string MitPosInfo = "MitPosInfo";
                public const string Benutzer = "Benutzer";
                public const string BelnetorKonditionenPreisherkunftJson = "BelnetorKonditionenPreisherkunftJson";
                public const string NurLesen = "NurLesen";
            }
        }

        /// <summary>
        /// Several values repeat across the structs below, so changing a value in one place does
        /// not carry over to its duplicates.
        /// </summary>
        public struct Datenstrukturen
        {
            /// <summary>
            /// PreisherkunftListLoadJson and PreisherkunftListSaveJson are the only short fields
            /// here without a prefixed counterpart further down.
            /// </summary>
            public struct PreisherkunftErfassung
            {
                public const string Beleg = "Beleg";
                public const string Betrag = "Betrag";
                public const string Menge = "Menge";
                public const string MengeNks = "MengeNks";
                public const string MitPosInfo = "MitPosInfo";
                public const string Position = "Position";
                public const string Wkz = "Wkz";
                public const string NurLesen = "NurLesen";
                public const string PreisherkunftListLoadJson = "PreisherkunftListLoadJson";
                public const string PreisherkunftListSaveJson = "PreisherkunftListSaveJson";
                public const string HinweisText = "HinweisText";

                public struct DataContainerChildNames
                {
                    /// <summary>
                    /// Name of the child collection inside the data container, kept apart from the
                    /// plain field names of the entry structure.
                    /// </summary>
                    public const string DtoChildNamePreisherkunftCollection = "PreisherkunftCollection";
                }

                /// <summary>
                /// Prefixed counterparts of the short fields above, each with the value
                /// "BelnetorPreisherkunft" plus the field name.
                /// </summary>
                public const string PreisherkunftBeleg = "BelnetorPreisherkunftBeleg";
                public const string PreisherkunftBetrag = "BelnetorPreisherkunftBetrag";
                public const string PreisherkunftMenge = "BelnetorPreisherkunftMenge";
                public const string PreisherkunftMengeNks = "BelnetorPreisherkunftMengeNks";
                public const string PreisherkunftMitPosInfo = "BelnetorPreisherkunftMitPosInfo";
                public const string PreisherkunftPosition = "BelnetorPreisherkunftPosition";
                public const string PreisherkunftWkz = "BelnetorPreisherkunftWkz";
                public const string PreisherkunftNurLesen = "BelnetorPreisherkunftNurLesen";
                public const string PreisherkunftHinweisText = "BelnetorPreisherkunftHinweisText";
            }

            public struct PreisherkunftItem
            {
                /// <summary>
                /// The value equals the prefix that the prefixed PreisherkunftErfassung fields put
                /// in front of their names.
                /// </summary>
                public const string BelnetorPreisherkunft = "BelnetorPreisherkunft";
                /// <summary>
                /// From Key onward each value equals its member name, except Mengeneinheit.
                /// </summary>
                public const string Key = "Key";
                public const string Abzug = "Abzug";
                public const string Betrag = "Betrag";
                public const string BetragManuell = "BetragManuell";
                public const string Bezeichnung = "Bezeichnung";
                public const string Ebene = "Ebene";
                public const string Gesamt = "Gesamt";
                /// <summary>
                /// The member is called Mengeneinheit but its value is the short form "ME".
                /// </summary>
                public const string Mengeneinheit = "ME";
                public const string TemplateTyp = "TemplateTyp";
                public const string PosType = "PosType";
                public const string Preisherkunft = "Preisherkunft";
                public const string Prozentsatz = "Prozentsatz";
                public const string ProzentsatzManuell = "ProzentsatzManuell";
                public const string BelegPositionUuid = "BelegPositionUuid";
                public const string BelegRabattIndex = "BelegRabattIndex";
                public const string BelegStaffelrabattId = "BelegStaffelrabattId";
                public const string KonditionId = "KonditionId";
                public const string StaffelMenge = "StaffelMenge";
            }

            public struct VkBeleg
            {
                /// <summary>
                /// This value and KonditionenTempTransfer below are repeated unchanged in
                /// VkBelegPosition, so document and line use the same field names for them.
                /// </summary>
                public const string StaffelKonditionCalculate = "BelnetorKonditionenStaffelKonditionenCalculate";
                public const string KonditionenFlag = "BelnetorKonditionenFlag";
                public const string KonditionenTempTransfer = "BelnetorKonditionenTempTransfer";
            }

            public struct VkBelegKondition
            {
                /// <summary>
                /// Document and line conditions both use the field name "BelnetorKonditionen".
                /// </summary>
                public const string Konditionen = "BelnetorKonditionen";
            }

            public struct VkBelegPosition
            {
                public const string StaffelKonditionCalculate = "BelnetorKonditionenStaffelKonditionenCalculate";
                /// <summary>
                /// The value writes VK in capitals, unlike the member name; keep the casing exactly
                /// as it is.
                /// </summary>
                public const string KondVkIstRabattfaehig = "BelnetorKonditionenVKIstRabattfaehig";
                public const string StaffelKonditionenIgnoreRecalc = "BelnetorKonditionenStaffelKonditionenIgnoreRecalc";
                public const string RemoveVerdeckteKonditionen = "BelnetorKonditionenRemoveVerdeckteKonditionen";
                public const string MengeBasisProPalette = "BelnetorKonditionenMengeBasisProPalette";
                public const string KonditionenTempTransfer = "BelnetorKonditionenTempTransfer";
            }

            public struct VkBelegPositionKondition
            {
                public const string Konditionen = "BelnetorKonditionen";
                /// <summary>
                /// Staffelkonditionen uses the prefix "BelnetorStaffelKonditionen", not
                /// "BelnetorKonditionen" like the entry above.
                /// </summary>
                public const string Staffelkonditionen = "BelnetorStaffelKonditionen";
                /// <summary>
                /// From here on the values are unprefixed column names, each equal to its member
                /// name.
                /// </summary>
                public const string BelID = "BelID";
                public const string BelPosID = "BelPosID";
                public const string Tan = "Tan";
                public const string Basis = "Basis";
                public const string BasisEW = "BasisEW";
                public const string Betrag = "Betrag";
                public const string BetragEW = "BetragEW";
                public const string DezimalstellenPreis = "DezimalstellenPreis";
                public const string DezimalstellenSatz = "DezimalstellenSatz";
                public const string BezeichnungListe = "BezeichnungListe";
                public const string BezeichnungGruppe = "BezeichnungGruppe";
                public const string KonditionID = "KonditionID";
                public const string KonditionListeID = "KonditionListeID";
                public const string Ebene = "Ebene";
                public const string KonditionSatz = "KonditionSatz";
                public const string GueltigVon = "GueltigVon";
                public const string GueltigBis = "GueltigBis";
                public const string ErloesminderungsKonto = "ErloesminderungsKonto";
                public const string RueckstellungKonto = "RueckstellungKonto";
                public const string KonditionTyp = "KonditionTyp";
                public const string StaffelMenge = "StaffelMenge";
                public const string StaffelME = "StaffelME";
                public const string Qualifier = "Qualifier";
                public const string StaffelKonditionModus = "StaffelKonditionModus";
                public const string Sonderpreis = "Sonderpreis";
            }
        }
    }
}
