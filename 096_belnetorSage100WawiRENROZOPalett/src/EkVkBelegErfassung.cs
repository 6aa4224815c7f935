/*
 * Groups three public string constants under the nested struct Constants.EkVkBelegErfassung;
 * because they are const fields, their values are compiled into the code that uses them, so
 * changing a value requires rebuilding that code.
 */
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.GARRITIX
{
    public static class Constants
    {
        public struct EkVkBelegErfassung
        {
            public const String abaLadungstraegerErfassungPrepareDialog = "LadungstraegerErfassungPrepareDialog";
            public const String abaLadungstraegerErfassungClosedDialog = "LadungstraegerErfassungClosedDialog";
            public const String abaLadungstraegerErfassungValidateBelegart = "abaLadungstraegerErfassungValidateBelegart";
        }
    }
}
