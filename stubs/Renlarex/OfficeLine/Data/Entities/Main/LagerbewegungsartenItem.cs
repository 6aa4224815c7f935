// Stand-in for the Renlarex host: a stock movement type, a row of ELBELORLagerbewegungsarten
// (Renlarex.OfficeLine.Data.Entities.Main.LagerbewegungsartenItem), with its user-defined fields.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerbewegungsartenItem : EntityItem
    {
        public short Mandant { get; set; }
        public string Bewegungsart { get; set; }
        public string Bezeichnung { get; set; }
        public short? Bestandswirkung { get; set; }
    }
}
