// Stand-in for the Renlarex host: the change state of an entity item (Renlarex.OfficeLine.Data.Entities.EntityDataState);
// callers set it on an item (EntityItem.State), Save writes the item as before.
namespace Renlarex.OfficeLine.Data.Entities
{
    public enum EntityDataState
    {
        Unchanged = 0,
        New = 1,
        Modified = 2,
        Deleted = 3,
        Added = New
    }
}
