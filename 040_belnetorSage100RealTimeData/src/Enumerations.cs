/*
 * Lists the lifecycle states a record can be in.
 */
namespace belnetor.Sage100.RealTimeData
{
    public class Enumerations
    {
        public enum State
        {
            Undefined,
            New,
            Existing,
            ReadOnly,
            Deleted
        }
    }
}
