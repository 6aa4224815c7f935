/*
 * Collects, in nested structs, the string names of database user fields, stock movement codes and
 * table names needed by the Chargenkosten code. Every value is a compile-time const, so it is
 * copied into each assembly that references it, and after a change every such assembly must be
 * rebuilt. Each string has to match the database name exactly, because a misspelling only shows up
 * when a query using it runs.
 */
namespace belnetor.Sage100.Wawi.Chargenkosten.Configuration
{
    /// <summary>
    /// Klasse für die Konstanten
    /// </summary>
    public static class ChargenkostenKonstanten
    {
        /// <summary>
        /// Die benutzerfelder der ERP-Tabellen
        /// </summary>
        public struct Benutzerfelder
        {
            /// <summary>
            /// Die benutzerfelder der Chargentabelle
            /// </summary>
            public struct Charge
            {
                /// <summary>
                /// Two flags on a batch row: one marks that its costs were changed, the other that
                /// they were entered manually.
                /// </summary>
                public const string UserIstKostenGeaendert = "USER_IstKostenGeaendert";
                public const string UserIstKostenManuell = "USER_IstKostenManuell";
                public const string UserEk = "USER_EK";
                public const string UserFaBelId = "USER_FaBelID";
                /// <summary>
                /// From here to UserKostenWerkzeugGesamt each cost area comes as a pair of a plain
                /// field and a Gesamt field. The areas match the KostenType members Arbeitsplatz,
                /// ArbeitsplatzLohn, Material, Kosten, Fremdfertigung, StillStand, StillStandLohn,
                /// Verschnitt and Werkzeug, although the order here differs from the enum order.
                /// </summary>
                public const string UserKostenArbeitsplatz = "USER_KostenArbeitsplatz";
                public const string UserKostenArbeitsplatzGesamt = "USER_KostenArbeitsplatzGesamt";
                public const string UserKostenArbeitsplatzLohn = "USER_KostenArbeitsplatzLohn";
                public const string UserKostenArbeitsplatzLohnGesamt = "USER_KostenArbeitsplatzLohnGesamt";
                public const string UserKostenMaterial = "USER_KostenMaterial";
                public const string UserKostenMaterialGesamt = "USER_KostenMaterialGesamt";
                public const string UserKostenKosten = "USER_KostenKosten";
                public const string UserKostenKostenGesamt = "USER_KostenKostenGesamt";
                public const string UserKostenFremdfertigung = "USER_KostenFremdfertigung";
                public const string UserKostenFremdfertigungGesamt = "USER_KostenFremdfertigungGesamt";
                public const string UserKostenStillStand = "USER_KostenStillStand";
                public const string UserKostenStillStandGesamt = "USER_KostenStillStandGesamt";
                public const string UserKostenStillStandLohn = "USER_KostenStillStandLohn";
                public const string UserKostenStillStandLohnGesamt = "USER_KostenStillStandLohnGesamt";
                public const string UserKostenVerschnitt = "USER_KostenVerschnitt";
                public const string UserKostenVerschnittGesamt = "USER_KostenVerschnittGesamt";
                public const string UserKostenWerkzeug = "USER_KostenWerkzeug";
                public const string UserKostenWerkzeugGesamt = "USER_KostenWerkzeugGesamt";
                /// <summary>
                /// A single total field with no Gesamt partner, unlike the per-area cost fields
                /// around it.
                /// </summary>
                public const string UserKostenGesamt = "USER_KostenGesamt";
                /// <summary>
                /// Hour counts for workstation time and downtime, again as plain and Gesamt pairs.
                /// </summary>
                public const string UserArbeitsplatzAnzahlStunden = "USER_ArbeitsplatzAnzahlStunden";
                public const string UserArbeitsplatzAnzahlStundenGesamt = "USER_ArbeitsplatzAnzahlStundenGesamt";
                public const string UserStillstandAnzahlStunden = "USER_StillstandAnzahlStunden";
                public const string UserStillstandAnzahlStundenGesamt = "USER_StillstandAnzahlStundenGesamt";
                /// <summary>
                /// Produced quantity, also without a Gesamt partner.
                /// </summary>
                public const string UserFertigungsmenge = "USER_Fertigungsmenge";
                /// <summary>
                /// Four price fields of the batch: purchase, sales, stock and difference. The case
                /// of the values (PreisEK, PreisVK) differs from the constant names, so copy the
                /// strings rather than the names.
                /// </summary>
                public const string UserPreisEk = "USER_PreisEK";
                public const string UserPreisVk = "USER_PreisVK";
                public const string UserPreisLager = "USER_PreisLager";
                public const string UserPreisDifferenz = "USER_PreisDifferenz";
                /// <summary>
                /// Zusatzkosten and Manuell follow the same plain/Gesamt pairing and match the
                /// KostenType members of the same names. BerechnungConfigData sets both of their
                /// factors from a single Zusatzkosten flag.
                /// </summary>
                public const string UserZusatzkosten = "USER_Zusatzkosten";
                public const string UserZusatzkostenGesamt = "USER_ZusatzkostenGesamt";
                public const string UserKostenManuell = "USER_KostenManuell";
                public const string UserKostenManuellGesamt = "USER_KostenManuellGesamt";
            }

            /// <summary>
            /// Die benutzerfelder der Fertigungsauftragstabelle
            /// </summary>
            public struct Fertigungsauftrag
            {
                /// <summary>
                /// Fields on the production order table. The value spells EK in upper case while
                /// the constant name does not, so the string is what matters.
                /// </summary>
                public const string UserMittlererEk = "USER_MittlererEK";
                public const string UserChargenpreis = "USER_Chargenpreis";
            }

            /// <summary>
            /// Die benutzerfelder für die Lagerbuchung
            /// </summary>
            public struct Lagerbuchung
            {
                /// <summary>
                /// The only user field defined for stock postings.
                /// </summary>
                public const string UserChargenKosten = "USER_ChargenKosten";
            }
        }

        /// <summary>
        /// Alle Lagerbewegungsarten
        /// </summary>
        public struct Lagerbewegungsarten
        {
            /// <summary>
            /// Entnahme
            /// </summary>
            public const string BewegungsArtEntnahme = "EM";
            /// <summary>
            /// Zugang
            /// </summary>
            public const string BewegungsArtZugang = "ZM";
        }
        /// <summary>
        /// Die Tabellennamen der ERP-Tabellen
        /// </summary>
        public struct TabellenNamen
        {
            /// <summary>
            /// Chargen
            /// </summary>
            public const string Chargen = "ELBELORChargen";

            /// <summary>
            /// These three tables use the ELBELOR prefix, like Chargen above, and are given exactly
            /// as the database names them.
            /// </summary>
            public const string LagerplatzbuchungenJobs = "ELBELORLagerplatzbuchungenJobs";

            public const string Lagerplatzbuchungen = "ELBELORLagerplatzbuchungen";

            public const string Lagerplatzbestaende = "ELBELORLagerplatzbestaende";

            /// <summary>
            /// Artikelvarianten
            /// </summary>
            public const string ElbelorArtikelVarianten = "ELBELORArtikelVarianten";

            /// <summary>
            /// Die Einkaufsbelegearten
            /// </summary>
            public const string ElbelorEkBelegarten = "KHKEKBelegarten";

            /// <summary>
            /// Die Verkaufsbelegearten
            /// </summary>
            public const string ElbelorVkBelegarten = "KHKVKBelegarten";

            /// <summary>
            /// Die Einkaufsbelege
            /// </summary>
            public const string ElbelorEkBelege = "KHKEKBelege";

            /// <summary>
            /// Die Einkaufsbelegpositionen
            /// </summary>
            public const string ElbelorEkBelegePositionen = "KHKEKBelegePositionen";

            /// <summary>
            /// As with the other Ek and Vk entries, the constant name carries the Elbelor prefix
            /// while the table name itself starts with KHK.
            /// </summary>
            public const string ElbelorEkBelegePositionenChargen = "KHKEKBelegePositionenChargen";

            /// <summary>
            /// Die Verkaufsbelege
            /// </summary>
            public const string ElbelorVkBelege = "KHKVKBelege";

            /// <summary>
            /// Die Fertigungsaufträge
            /// </summary>
            public const string PpsFaBelege = "ELBELORPpsFaBelege";

            /// <summary>
            /// Die Rückmeldungen
            /// </summary>
            public const string PpsRueckmeldungen = "KHKPPSRueckmeldungen";

            /// <summary>
            /// Pairs by name with PpsRueckmeldungen, but this table uses the ELBELOR prefix instead
            /// of KHK.
            /// </summary>
            public const string PpsRueckmeldungenChargen = "ELBELORPpsRueckmeldungenChargen";

            /// <summary>
            /// The aba-prefixed names sit alongside the ELBELOR standard tables and are used exactly as
            /// written.
            /// </summary>
            public const string ChargenKosten = "dalnoViaKosten";
            /// <summary>
            /// Same base name as ChargenKosten with a Tracking suffix, written in the same mixed
            /// case.
            /// </summary>
            public const string ChargenKostenTracking = "dalnoViaKostenTracking";

            /// <summary>
            /// The value starts with lower-case abatmp, while the constant name starts with Aba.
            /// Table names here are used as written, so the casing of the string must be kept.
            /// </summary>
            public const string AbaTmpChargenPreisPps = "abatmpChargenPreisPPS";

            /// <summary>
            /// The value's casing (abaPPSFaBelegeFibu) differs from the constant name
            /// AbaPpsFaBelegeFibu; only the string is passed on.
            /// </summary>
            public const string AbaPpsFaBelegeFibu = "abaPPSFaBelegeFibu";

            /// <summary>
            /// The value starts with lower-case vw and ends in upper-case VK, so its casing differs
            /// from the constant name VwDalnoViaKostenVk.
            /// </summary>
            public const string VwDalnoViaKostenVk = "vwdalnoViaKostenVK";
        }
    }
}
