// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.VKBelegePositionenRepository: MainEntities.VKBelegePositionen, the sales document lines, keyed by BelPosID, Mandant.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegePositionenRepository : EntityTable<VKBelegePositionenItem>
    {
        public VKBelegePositionenRepository(GenericDevice device) : base(device, "KHKVKBelegePositionen", "BelPosID", "Mandant") { }

        public new VKBelegePositionenSet GetList(QueryParameterList clause)
        {
            var set = new VKBelegePositionenSet();
            set.AddRange(base.GetList(clause));
            return set;
        }
    }
}
