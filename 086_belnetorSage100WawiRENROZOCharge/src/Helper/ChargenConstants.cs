/*
 * Holds only enum constants. The numbers carry the meaning rather than the names, so changing a
 * member's value changes what every stored or compared value of that enum means. The first two
 * enums are the release-status levels checked on open-item clearing and their released
 * counterpart. The nested class holds two parallel lists of batch actions.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Helper
{
    /// <summary>
    /// Batch action permissions, numbered 1 to 4 as in the VB batch functions (173 abaEnum), and the
    /// values of the company settings 250203896/250203897 (release status check on open-item clearing).
    /// </summary>
    public static class ChargenConstants
    {
        public enum FreigabeStatusPelriroOpKlaerung
        {
            KeinePruefung = 0,
            Gesperrt = 1,
            Unbeprobt = 2,
            GesperrtUnbeprobt = 3,
            GesperrtUnbeprobtSonderfreigabe = 4
        }

        /// <summary>
        /// Also uses 0 for no check, but its members name released states where the first enum
        /// names locked ones.
        /// </summary>
        public enum FreigabeStatusPelriroOpKlaerungReverse
        {
            KeinePruefung = 0,
            Freigegeben = 1,
            Sonderfreigabe = 2,
            FreigegebenSonderfreigabe = 3
        }

        public static class ChargenBerechtigungen
        {
            /// <summary>
            /// Permissions and options share the numbers 1 to 5 member by member, so a permission
            /// and the option for the same action always have equal values.
            /// </summary>
            public enum ChargenFunctionsSecurityPermissionsEnum
            {
                ChargenFunctionsSecurityPermissionChargeSperren = 1,
                ChargenFunctionsSecurityPermissionChargeFreigeben = 2,
                ChargenFunctionsSecurityPermissionChargeSonderfreigabe = 3,
                ChargenFunctionsSecurityPermissionChargeInaktivSetzen = 4,
                ChargenFunctionsSecurityPermissionChargeUnbeprobt = 5
            }

            public enum ChargenFunctionsSecurityOptionsEnum
            {
                ChargenFunctionsSecurityOptionChargeSperren = 1,
                ChargenFunctionsSecurityOptionChargeFreigeben = 2,
                ChargenFunctionsSecurityOptionChargeSonderfreigabe = 3,
                ChargenFunctionsSecurityOptionChargeInaktivSetzen = 4,
                ChargenFunctionsSecurityOptionChargeUnbeprobt = 5
            }
        }
    }
}
