// Own type the first commit names but does not hold (063): the method names of the stock label macro.
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    public static class EtikettendruckMethods
    {
        public const string LagerbestandEtikettendruckInitialze = "LagerbestandEtikettendruckInitialze";
        public const string LagerbestandEtikettendruckPreparePrint = "LagerbestandEtikettendruckPreparePrint";
        public const string LagerbestandEtikettendruckMarkAll = "LagerbestandEtikettendruckMarkAll";
        public const string LagerbestandEtikettendruckUnMarkAll = "LagerbestandEtikettendruckUnMarkAll";
    }
}
