// Own type the first commit names but does not hold (063): the method names of the production-order label macro.
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    public static class FertigungsauftragEtikettendruckMethods
    {
        public const string FertigungsauftragEtikettendruckPrepare = "FertigungsauftragEtikettendruckPrepare";
        public const string FertigungsauftragEtikettendruckPreparePrintBeleg = "FertigungsauftragEtikettendruckPreparePrintBeleg";
        public const string FertigungsauftragEtikettendruckPreparePrintPositionen = "FertigungsauftragEtikettendruckPreparePrintPositionen";
    }
}
