/*
 * Integer keys under which the pricing code reads Mandant settings through
 * PropertyManager.GetValue: the price input mode, the date basis for VK and EK, and the
 * standard-price switches.
 */
namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung
{
    public static class MandantProperties
    {
        public struct Allgemein
        {
            public const int EingabePreisVk = 250208301;
            public const int BasisDatumErmittlungPreisVk = 250208302;
            public const int BasisDatumErmittlungPreisEk = 250208303;
            public const int StandardPreisBeachtenVk = 250208304;
            public const int StandardPreisBeachtenEk = 250208305;
        }
    }
}
