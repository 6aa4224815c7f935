// Own type the first commit names but does not hold (063): the method names of the document-entry label macro.
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    public static class CommonMethods
    {
        public const string BelegerfassungEtikettendruckPrepare = "BelegerfassungEtikettendruckPrepare";
        public const string BelegerfassungEtikettendruckSaveAnzahl = "BelegerfassungEtikettendruckSaveAnzahl";
    }
}
