using belnetor.Sage100.Integration.Print;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace belnetor.Sage100.Integration.Telrirel
{
    /// <summary>
    /// The standard print process of a sales/purchase document (035's PrintEngine) with the document's report
    /// parameters (BelegHandle, Erfassungsart) and the area printer of the MDE user.
    /// </summary>
    public static class PrintEngine
    {
        public static bool PrintDruckProzessStandard(Mandant man, int belId, Erfassungsart erfassungsart, string belegkennzeichen, string formularvariante,
            string benutzer, bool supressPreview, DruckConfig druck, DruckConfigLager druckConfigLager)
        {
            var prms = new NamedParameters();
            prms.Add(new NamedParameter { Name = "BelegHandle", DataType = DataTypeSimple.Integer, Value = belId.ToString() });
            prms.Add(new NamedParameter { Name = "Erfassungsart", DataType = DataTypeSimple.Integer, Value = ((int)erfassungsart).ToString() });
            return new belnetor.Sage100.Integration.Print.PrintEngine().PrintDruckProzessStandard(man, DruckProcessTyp.Normal, belegkennzeichen, formularvariante,
                benutzer, prms, null, supressPreview, druck?.Printer, druckConfigLager);
        }
    }
}
