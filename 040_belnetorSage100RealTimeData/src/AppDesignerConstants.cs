/*
 * Holds fixed string keys: the parameter name that carries the Lagerassistent identifier and the
 * search class names for articles and article variants.
 */
namespace belnetor.Sage100.RealTimeData
{
    public class AppDesignerConstants
    {
        public const string LagerassistentGuid = "LagerassistentGuid";

        public struct AppDesignerSuchklassen
        {
            public struct SageSystem
            {
                public static string ClsArtikel = "clsArtikel.Sage.System";
                public static string ClsArtikelvarianten = "clsArtikelVarianten.Sage.System";
            }
        }
    }
}
