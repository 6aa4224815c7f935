/*
 * Immutable pair of a result type and a key, both fixed in the constructor.
 */
namespace belnetor.Sage100.Wawi.Mde
{
    public class MdeBelegResult
    {
        public MdeResultTyp Type { get; }
        public string Key { get; }

        public MdeBelegResult(MdeResultTyp type, string key)
        {
            this.Type = type;
            this.Key = key;
        }
    }
}
