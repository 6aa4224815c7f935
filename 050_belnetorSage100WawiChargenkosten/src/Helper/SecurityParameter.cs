// Licence parameters of the Chargenkosten app (defined nowhere in the repository; 010 and 110 have their own
// SecurityParameter with other members): app id 68, revision 4, as 165's Lizenzpruefung passes them.
namespace belnetor.Sage100.Wawi.Chargenkosten.Helper
{
    public static class SecurityParameter
    {
        public enum SecurityApps : short { Chargenkosten = 68 }

        public enum SecurityKomponente : short { Export = 4 }
    }
}
