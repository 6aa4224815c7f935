/*
 * Holds three fixed string constants under GarritixDepricatedProperties, each starting with
 * "belnetor".
 */
namespace belnetor.Mde
{
    public static class GarritixDepricatedProperties
    {
        /// <summary>
        /// The value leaves out the "Wawi" in the field name, so matching by string uses the value.
        /// </summary>
        public const string belnetorWawiPaletten = "belnetorPaletten";
        public const string belnetorWawiPalettenPosReferencen = "belnetorPalettePositionReferencen";
        public const string belnetorMdeRueckmeldung = "belnetorMdeRueckmeldung";
    }
}
