// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Engine.ErfassungsartEnum: sales or purchasing side, with the
// values of the capture type (Wawi.Tools.Erfassungsart 4000/4100) it is compared with.
namespace Renlarex.OfficeLine.Engine
{
    public enum ErfassungsartEnum
    {
        ELBELORVerkauf = 4000,
        ELBELOREinkauf = 4100
    }
}
