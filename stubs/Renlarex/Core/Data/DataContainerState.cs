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
        Deleted = Delete,
        // name of the labels' RealTimeData (063): a container to be added
        Added = New,
        // name of the quick-entry history (047): a container sent as read
        Unchanged = Existing,
        // the spelling of 097
        unchanged = Existing
    }
}
