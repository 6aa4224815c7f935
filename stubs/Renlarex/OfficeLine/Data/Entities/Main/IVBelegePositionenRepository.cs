// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.IVBelegePositionenRepository: MainEntities.IVBelegePositionen, keyed by Mandant, ZaehllisteID, Position.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class IVBelegePositionenRepository : EntityTable<IVBelegePositionenItem>
    {
        public IVBelegePositionenRepository(GenericDevice device) : base(device, "KHKIVBelegePositionen", "Mandant", "ZaehllisteID", "Position") { }

        public new IVBelegePositionenSet GetList(QueryParameterList clause)
        {
            var set = new IVBelegePositionenSet();
            set.AddRange(base.GetList(clause));
            return set;
        }
    }
}
