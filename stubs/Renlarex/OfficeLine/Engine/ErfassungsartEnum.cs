// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Engine.ErfassungsartEnum: sales or purchasing side.
namespace Renlarex.OfficeLine.Engine
{
    public enum ErfassungsartEnum
    {
        ELBELORVerkauf = 0,
        ELBELOREinkauf = 1
    }
}
