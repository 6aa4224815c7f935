// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.EKBelegePositionenChargenRepository: MainEntities.EKBelegePositionenChargen, the batches of purchase document lines, keyed by Mandant, BelPosID, BelPosStID, Charge.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegePositionenChargenRepository : EntityTable<EKBelegePositionenChargenItem>
    {
        public EKBelegePositionenChargenRepository(GenericDevice device) : base(device, "KHKEKBelegePositionenChargen", "Mandant", "BelPosID", "BelPosStID", "Charge") { }

        public new EKBelegePositionenChargenSet GetList(QueryParameterList clause)
        {
            var set = new EKBelegePositionenChargenSet();
            set.AddRange(base.GetList(clause));
            return set;
        }
    }
}
