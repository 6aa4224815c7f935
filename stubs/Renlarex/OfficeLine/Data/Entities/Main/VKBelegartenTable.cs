// Stand-in for the Renlarex host: the entity table of KHKVKBelegarten, whose full list answers a VKBelegartenSet
// (Renlarex.OfficeLine.Data.Entities.Main.VKBelegartenTable).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegartenTable : EntityTable<VKBelegartenItem>
    {
        public VKBelegartenTable(GenericDevice device) : base(device, "KHKVKBelegarten", "Kennzeichen") { }

        /// <summary>All rows (the flag is the host's read-uncommitted option).</summary>
        public VKBelegartenSet GetList(bool readUncommitted)
        {
            var set = new VKBelegartenSet();
            set.AddRange(GetList(new QueryParameterList()));
            return set;
        }
    }
}
