/*
 * Holds two string keys and one short value as compile-time constants.
 */
namespace belnetor.Sage100.Wawi.Mde.Freigabe
{
    public static class Constants
    {
        public const string MdeBelegFreigabeKeyMdeBelege = "FreigabeBelege";
        public const string MdeBelegFreigabeKeyAbfBelege = "AbfBelege";
        
        public const short ErfassungsartProduktion = 7;
    }
}
