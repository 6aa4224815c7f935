// Stand-in for the Renlarex host: the base of a data reference process (Renlarex.OfficeLine.Shared.RealTimeData.DataReferenceProcess.DataReferenceProcessBase):
// a named process the screen calls with named parameters and that answers with named parameters, started as a macro is.
namespace Renlarex.OfficeLine.Shared.RealTimeData.DataReferenceProcess
{
    public abstract class DataReferenceProcessBase : Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase
    {
    }
}
