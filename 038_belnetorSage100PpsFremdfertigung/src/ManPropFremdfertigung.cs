/*
 * Holds mandant property ids. The first three are the numbers PpsFfBuildBase.Initialize reads for
 * its three document-code lists.
 */
namespace belnetor.Sage100.Pps.Fremdfertigung
{
    public static class ManPropFremdfertigung
    {
        public const int EinkaufBelegartBestellend = 250202401; /*ManPropEinkaufBelegartBestellend*/
        public const int EinkaufBelegartLiefernd = 250202402; /*ManPropEinkaufBelegartLiefernd*/
        public const int EinkaufBelegartLieferndOhneMek = 250202403; /*ManPropEinkaufBelegartLieferndOhneMek*/

        //Fremdfertigung
        public const int MdeBelegartFremdfertigung = 250202404; //ManPropMdeBelegartFremdfertigung
    }
}
