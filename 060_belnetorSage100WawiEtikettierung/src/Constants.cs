/*
 * Holds the table and column names, the EAN length, and the application and document type
 * identifiers shared by the label printing code.
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;


namespace belnetor.Sage100.Wawi.Etikettierung
{
    public class Constants
    {
        #region Fields

        public const string TBL_ARTIKEL = "ELBELORArtikel";
        public const string TBL_ARTIKEL_VARIANTEN = "ELBELORArtikelVarianten";
        public const string TBL_ABA_ARTIKEL_EAN = "abaArtikelEAN";
        public const string COLUMN_EAN_DEFAULT = "EANNummer";
        /// <summary>
        /// GetNextFreeEAN includes these three article columns in its number search only after
        /// CheckFieldExists finds them in the article table.
        /// </summary>
        public const string COLUMN_EAN_PALETTE = "USER_EANPalette";
        public const string COLUMN_EAN_HANDELSEINHEIT = "USER_EANHandelseinheit";
        public const string COLUMN_EAN_VERBRAUCHEREINHEIT = "USER_EANUnterVP";
        /// <summary>
        /// When the article EAN column configured in property 250200313 holds this marker, WriteEAN
        /// and DeleteEAN leave the article table alone.
        /// </summary>
        public const string COLUMN_EAN_KEINE = "<keine>";
        public const string COLUMN_HANDELSEINHEIT_UMRECHNUNG = "USER_UmrechnungHandelseinheit";
        public const short ANZAHL_ETIKETT = 1;
        /// <summary>
        /// The full EAN-13 length; the number range logic works on the first 12 digits, and
        /// EANCreateComplete appends the check digit.
        /// </summary>
        public const int EAN13_LAENGE = 13;

		#endregion Fields

		#region Nested Structs

		/// <summary>
		/// Holds constants only: the struct carries no instance data and serves as a naming scope,
		/// as does UserFieldsBelegarten.
		/// </summary>
		public struct Security
        {
            public const short APP_ETIKETTIERUNG = 3;
            public const string APP_NAME_ETIKETTIERUNG = "Etikettierung";
            public const short APP_REVISION = 2;
            public const bool SUPPORTS_CLIENT = true;
            public const bool SUPPORTS_LIGHT = false;

            // pelriro Etikettierung
            public const short APP_ETIKETTIERUNG_PELRIRO = 57;
            public const string APP_NAME_ETIKETTIERUNG_PELRIRO = "Pelriro Etikettierung";
        }

        public struct UserFieldsBelegarten
        {
            public const string MitEtikettierung = "USER_MitEtikettierung";
            public const string MitEtikettierungRFID = "USER_MitEtikettierungRFID";
            public const string MitPostetikett = "USER_MitPostetikett";
        }

        #endregion Nested Structs
    }
}
