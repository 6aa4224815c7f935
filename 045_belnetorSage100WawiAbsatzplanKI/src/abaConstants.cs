/*
 * Single-letter import type codes: GetImportTyp derives one from a file name, and PrepareXml
 * compares its argument with Week and Month.
 */
namespace belnetor.Sage100.Wawi.AbsatzplanKI
{
    public static class abaConstants
    {
        public struct VorhersageImportTyp
        {
            public const string None = "x";
            public const string Day = "d";
            public const string Week = "w";
            public const string Month = "m";
            public const string Year = "y";
        }
    }
}
