/*
 * Gives the names of the purchase (Ek) and sales (Vk) tables, each with an archive variant. Each
 * set covers the additional cost headers, their per-position splits, and the document positions
 * with their batches. ChargenkostenData uses the Vk names by default and switches to the Ek names
 * for Erfassungsart.Einkauf.
 */
namespace belnetor.Sage100.Wawi.Chargenkosten.Data
{
    public static class Constants
    {

        public struct TabellenNamen
        {
            public const string AbaEkBelegeZusatzkosten = "abaEKBelegeZusatzkosten";
            public const string AbaArchivEkBelegeZusatzkosten = "abaArchivEKBelegeZusatzkosten";
            public const string AbaVkBelegeZusatzkosten = "abaVKBelegeZusatzkosten";
            public const string AbaArchivVkBelegeZusatzkosten = "abaArchivVKBelegeZusatzkosten";

            public const string AbaEkBelegeZusatzkostenSplit = "abaEKBelegeZusatzkostenSplit";
            public const string AbaArchivEkBelegeZusatzkostenSplit = "abaArchivEKBelegeZusatzkostenSplit";
            public const string AbaVkBelegeZusatzkostenSplit = "abaVKBelegeZusatzkostenSplit";
            public const string AbaArchivVkBelegeZusatzkostenSplit = "abaArchivVKBelegeZusatzkostenSplit";

            /// <summary>
            /// These two pairs are the position and position-batch tables that get joined with the
            /// split tables.
            /// </summary>
            public const string ElbelorEkBelegePositionen = "KHKEKBelegePositionen";
            public const string ElbelorEkBelegePositionenChargen = "KHKEKBelegePositionenChargen";
            public const string ElbelorVkBelegePositionen = "KHKVKBelegePositionen";
            public const string ElbelorVkBelegePositionenChargen = "KHKVKBelegePositionenChargen";
        }

    }
}
