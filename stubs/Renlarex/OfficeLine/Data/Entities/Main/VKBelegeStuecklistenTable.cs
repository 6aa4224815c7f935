// Stand-in for the Renlarex host: the entity table of sales parts-list lines, whose list query answers a
// VKBelegeStuecklistenSet (Renlarex.OfficeLine.Data.Entities.Main.VKBelegeStuecklistenTable).

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegeStuecklistenTable : EntityTable<VKBelegeStuecklistenItem>
    {
        public VKBelegeStuecklistenTable(GenericDevice device) : base(device, "KHKVKBelegeStuecklisten", "Mandant", "BelPosStID") { }

        public new VKBelegeStuecklistenSet GetList(QueryParameterList parameters)
        {
            var set = new VKBelegeStuecklistenSet();
            set.AddRange(base.GetList(parameters));
            return set;
        }
    }
}
