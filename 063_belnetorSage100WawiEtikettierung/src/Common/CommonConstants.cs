// Own type the first commit names but does not hold (063): the user fields of the label printing: article labels per
// document type, postal labels per document type and customer (field names are case-insensitive).
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    public static class CommonConstants
    {
        public const string _UserMitEtikettierung = "USER_MitEtikettierung";
        public const string _UserMitPostEtikett = "USER_MitPostetikett";
        public const string _UserMitPostetikett = "USER_MitPostetikett";
    }
}
