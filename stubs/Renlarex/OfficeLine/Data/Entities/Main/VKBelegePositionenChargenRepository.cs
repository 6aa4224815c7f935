// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.VKBelegePositionenChargenRepository: MainEntities.VKBelegePositionenChargen, the batches of sales document lines, keyed by Mandant, BelPosID, BelPosStID, Charge.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegePositionenChargenRepository : EntityTable<VKBelegePositionenChargenItem>
    {
        public VKBelegePositionenChargenRepository(GenericDevice device) : base(device, "KHKVKBelegePositionenChargen", "Mandant", "BelPosID", "BelPosStID", "Charge") { }

        public new VKBelegePositionenChargenSet GetList(QueryParameterList clause)
        {
            var set = new VKBelegePositionenChargenSet();
            set.AddRange(base.GetList(clause));
            return set;
        }
    }
}
