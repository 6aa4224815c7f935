// Stand-in for the Renlarex host: the entity table of ELBELORLagerbewegungsarten, whose full list answers a LagerbewegungsartenSet
// (Renlarex.OfficeLine.Data.Entities.Main.LagerbewegungsartenTable).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerbewegungsartenTable : EntityTable<LagerbewegungsartenItem>
    {
        public LagerbewegungsartenTable(GenericDevice device) : base(device, "ELBELORLagerbewegungsarten", "Bewegungsart") { }

        /// <summary>All rows (the flag is the host's read-uncommitted option).</summary>
        public LagerbewegungsartenSet GetList(bool readUncommitted)
        {
            var set = new LagerbewegungsartenSet();
            set.AddRange(GetList(new QueryParameterList()));
            return set;
        }
    }
}
