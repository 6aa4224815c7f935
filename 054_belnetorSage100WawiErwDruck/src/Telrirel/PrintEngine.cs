// Own type the first commit names (belnetor.Sage100.Integration.Telrirel.PrintEngine) but does not hold: the report
// parameters of a document print, as the print processes read them (BelegHandle, Erfassungsart).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace belnetor.Sage100.Integration.Telrirel
{
    public static class PrintEngine
    {
        public static NamedParameters InitParameters(Mandant man, int belId, Erfassungsart erfassungsart)
        {
            var result = new NamedParameters();
            result.Add(new NamedParameter { Name = "BelegHandle", DataType = DataTypeSimple.Integer, Value = belId.ToString() });
            result.Add(new NamedParameter { Name = "Erfassungsart", DataType = DataTypeSimple.Integer, Value = ((int)erfassungsart).ToString() });
            return result;
        }
    }
}
