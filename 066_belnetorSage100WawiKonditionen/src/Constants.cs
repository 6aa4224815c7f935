/*
 * Holds the shared constants of the sales-conditions code: a client property id, the type ids used
 * to look up list and group names, the module's security registration values, the condition and
 * staggering enums, the keys of values kept on documents and lines, and the names of user fields.
 * KonditionenVKData reads several of these; their numeric and string values are what the database
 * queries and stored properties compare against.
 */
namespace belnetor.Sage100.Wawi.Konditionen
{
    public static class Constants
    {
        /// <summary>
        /// SetKunde reads this client property, converts it to a boolean and stores it in the
        /// document's USER_IstPreisbasisLiefertermin field.
        /// </summary>
        public const int ManPropPreisBasis = 250205401;
        /// <summary>
        /// Passed with a KonditionListeID to KonditionenData.GetBezeichnung so the condition list's
        /// name is fetched under this type id.
        /// </summary>
        public const int KonditionListeTyp = 1250205401;
        /// <summary>
        /// Passed with a KonditionGruppe to KonditionenData.GetBezeichnung so the condition group's
        /// name is fetched under this type id.
        /// </summary>
        public const int KonditionGruppeTyp = 1250205402;
        /// <summary>
        /// Must stay lower-case: GetStammForPos lowers RueckstellungKonto before comparing, so
        /// "Debitor" and "DEBITOR" both match it.
        /// </summary>
        public const string RueckstellungKontoDebitor = "debitor";

        public struct Security
        {
            public const short AppKonditionen = 54;

            public const string AppNameKonditionen = "Konditionen";

            public const short AppRevision = 2;

            public const bool SupportsClient = false;

            public const bool SupportsLight = true;

        }

        public enum StaffelMengeart : int
        {
            Verkauf = 0,
            Verpackung = 1,
            Paletten = 2
        }

        /// <summary>
        /// Stored as short; the value 1 is RechnungsUnwirksam, the number the document-level query
        /// in GetStammForBeleg filters on.
        /// </summary>
        public enum KonditionTyp : short
        {
            Rechnungswirksam = 0,
            RechnungsUnwirksam = 1,
            Verdeckt = 2,
            StaffelPreis = 3,
            StaffelRabatt = 4,
            BasisWirksam = 5,
            SonderPreis = 6,
            // the name the print add-in (068) gives the invoice-effective conditions it lists
            Konditionssatz = Rechnungswirksam,
            // the name the condition info view (069) gives the staggered discounts it leaves out
            IstRabattStaffelSatzByMenge = StaffelRabatt,
        }

        public enum StaffelKonditionModus : short
        {
            Keine = 0,
            HoechsteStaffel = 1,
            AdditiveStaffel = 2,
        }

        public enum BasisPreisfindung
        {
            Belegdatum = 0,
            Liefertermin = -1,
            // names of the conditions' RealTimeData (069): the article price at the document date / delivery date
            Produktpreis = Belegdatum,
            ProduktpreisLiefertermin = Liefertermin
        }

        /// <summary>
        /// Some keys share a string: BelegKonditionen and BelegPositionKonditionen are both
        /// "belnetorKonditionen", the two StaffelKonditionCalculate keys are equal, and
        /// UnusedProperties.BelegPositionKonditionenFlag equals BelegKonditionenFlag, so these keys
        /// cannot be told apart by their value alone.
        /// </summary>
        public struct GarritixPropertyKeys
        {
            public const string BelegKonditionenManagerKey = "belnetorKonditionenManager";
            public const string BelegKonditionen = "belnetorKonditionen";
            public const string BelegKonditionenFlag = "belnetorKonditionenFlag";

            public const string BelegStaffelKonditionCalculateKey = "belnetorStaffelKonditionenCalculate";

            public const string BelegPositionKonditionenManuell = "belnetorKonditionenManuell";
            public const string BelegPositionKonditionen = "belnetorKonditionen";
            public const string BelegPositionKonditionVkIstRabattfaehig = "belnetorKondVKIstRabattfaehig";

            public const string BelegPositionStaffelKonditionenListKey = "belnetorStaffelKonditionen";
            public const string BelegPositionArtikelItemKey = "belnetorArtikelItem";
            public const string BelegPositionStaffelKonditionCalculateKey = "belnetorStaffelKonditionenCalculate";
            public const string BelegPositionStaffelKonditionIgnoreRecalcKey = "belnetorStaffelKonditionenIgnoreRecalc";
            public const string BelegPositionRemoveVerdeckteKonditionen = "belnetorRemoveVerdeckteKonditionen";
            public const string BelegPositionMengeBasisProPaletteKey = "belnetorMengeBasisProPalette";

            public const string BelegUndPositionKonditionenPreisherkunft = "belnetorKonditionenPreisherkunft";

            public struct UnusedProperties
            {
                public const string BelegPositionKonditionenIgnoreRecalc = "belnetorKonditionenIgnoreRecalc";
                public const string BelegPositionKonditionenFlag = "belnetorKonditionenFlag";
            }
        }

        /// <summary>
        /// KonditionenVKData writes "USER_Konditionsliste" and "USER_IstPreisbasisLiefertermin" as
        /// literal strings that equal BelegKonditionListeId and BelegIsPreisBasisLiefertermin, so
        /// changing these constants does not change those accesses.
        /// </summary>
        public static class UserFieldConstants
        {
            public const string UserFieldBelegartKonditionenDrucken = "USER_IstKonditionenDrucken";
            public const string UserFieldBelegartKonditionenSortieren = "USER_IstKonditionenSortieren";
            public const string BelegKonditionListeId = "USER_Konditionsliste";
            public const string BelegKonditionBasisWirksamBetrag = "USER_KondBasisWirksamBetrag";
            public const string BelegIsPreisBasisLiefertermin = "USER_IstPreisbasisLiefertermin";
            public const string BelegIsStaffelKonditionenAuto = "USER_IstStaffelKonditionenAuto";
            public const string BelegPositionRabattOri = "USER_KondOriginalRabatt";
            public const string BelegPositionPreisOri = "USER_KondOriginalPreis";
            public const string BelegPositionPreisManuell = "USER_KondOriginalPreisManuell";
            public const string BelegPositionKondEinzelPreis = "USER_KondEinzelPreis";

            public const string BelegPositionKonditionenSatz = "USER_KonditionenSatz";
            public const string BelegPositionKonditionenBetrag = "USER_KonditionenBetrag";
            public const string BelegPositionKonditionenSatzNichtWirksam = "USER_KonditionenSatzNichtWirksam";
            public const string BelegPositionKonditionenBetragNichtWirksam = "USER_KonditionenBetragNichtWirksam";
            public const string BelegPositionKonditionUnterdruecken = "USER_KonditionUnterdruecken";

            public const string PaletteMengeHandelseinheit = "USER_VPVKUmrechnung";
            public const string PaletteMengeMengenart = "USER_MengeartHandelseinheit";
        }
    }
}
