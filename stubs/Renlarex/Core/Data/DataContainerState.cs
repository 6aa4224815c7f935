// Stand-in for the Renlarex host: the state of a RealTimeData data container (Renlarex.Core.Data).
namespace Renlarex.Core.Data
{
    public enum DataContainerState
    {
        Undefined = 0,
        New,
        Existing,
        Update,
        Delete,
        ReadOnly,
        Deleted = Delete
    }
}
