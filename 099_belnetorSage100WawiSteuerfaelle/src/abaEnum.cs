/*
 * Lists tax types with the fixed numeric values 0, 1, 2, 3 and 5; no member has the value 4.
 */
namespace belnetor.Sage100.Wawi.Steuerfaelle
{
    public class abaEnum
    {
        public enum STEUER_TYPES
        {
            TYPE_STEUERFREI=0,
            TYPE_INLAND=1,
            TYPE_EU_MIT_USTID=2,
            TYPE_EU_OHNE_USTID=3,
            TYPE_EXPORT=5
        }
    }
}
