/*
 * Holds user-field names as constants whose values come from nameof. Each string therefore equals
 * its identifier, and renaming a constant changes the field name it reads.
 */
namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Names of the article user fields (ELBELORArtikel) that the serial-number code reads.
    /// </summary>
    public static class ArtikelUdf
    {
        /// <summary>
        /// For example, USER_SeriennummerMHD below holds the string "USER_SeriennummerMHD".
        /// </summary>
        public const string USER_IstSeriennummerOhneMHD = nameof(USER_IstSeriennummerOhneMHD);
        public const string USER_SeriennummerMHDVorlage = nameof(USER_SeriennummerMHDVorlage);
        public const string USER_SeriennummerMHDME = nameof(USER_SeriennummerMHDME);
        public const string USER_SeriennummerMHD = nameof(USER_SeriennummerMHD);
        public const string USER_SeriennummerMHDMax = nameof(USER_SeriennummerMHDMax);
        public const string USER_SeriennummerMHDaufWochentag = nameof(USER_SeriennummerMHDaufWochentag);
        public const string USER_SeriennummerMHDaufTagImMonat = nameof(USER_SeriennummerMHDaufTagImMonat);
        public const string USER_SeriennummerMHDSonderregel = nameof(USER_SeriennummerMHDSonderregel);
    }
}
