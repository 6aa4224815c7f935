// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.EKBelegePositionenRepository: MainEntities.EKBelegePositionen, the purchase document lines, keyed by BelPosID, Mandant.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegePositionenRepository : EntityTable<EKBelegePositionenItem>
    {
        public EKBelegePositionenRepository(GenericDevice device) : base(device, "KHKEKBelegePositionen", "BelPosID", "Mandant") { }

        public new EKBelegePositionenSet GetList(QueryParameterList clause)
        {
            var set = new EKBelegePositionenSet();
            set.AddRange(base.GetList(clause));
            return set;
        }
    }
}
