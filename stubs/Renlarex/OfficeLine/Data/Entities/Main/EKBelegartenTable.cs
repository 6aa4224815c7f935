// Stand-in for the Renlarex host: the entity table of KHKEKBelegarten, whose full list answers a EKBelegartenSet
// (Renlarex.OfficeLine.Data.Entities.Main.EKBelegartenTable).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegartenTable : EntityTable<EKBelegartenItem>
    {
        public EKBelegartenTable(GenericDevice device) : base(device, "KHKEKBelegarten", "Kennzeichen") { }

        /// <summary>All rows (the flag is the host's read-uncommitted option).</summary>
        public EKBelegartenSet GetList(bool readUncommitted)
        {
            var set = new EKBelegartenSet();
            set.AddRange(GetList(new QueryParameterList()));
            return set;
        }
    }
}
