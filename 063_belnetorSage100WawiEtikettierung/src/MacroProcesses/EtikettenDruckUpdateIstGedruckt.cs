/*
 * Macro process that marks the label rows of one print job as printed. It reads the connection id
 * and print job id from the parameters and runs a single UPDATE on abaDrucketiketten, setting
 * IstGedruckt to -1 on rows that match the current client, the connection and the job.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Integration.Logging;

using belnetor.Sage100.Wawi.Etikettierung.Data;
using dp = belnetor.Sage100.Integration.Data.GenericDeviceDapper;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
  /// <summary>
  /// Kapselt Macro, das die Etiketten eines Druckjobs in der DB als gedruckt kennzeichnet.
  /// </summary>
  public class EtikettenDruckUpdateIstGedruckt : MacroProcessBase
  {
    protected override string Name
    {
      get { return "EtikettenDruckUpdateIstGedruckt"; }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      const string sqlStmtUpdateIstGedruckt = @"UPDATE abaDrucketiketten set IstGedruckt = -1 where ConnID = @ConnID and DruckJobId = @DruckjobID and Mandant = @Mandant";

      int connId = ConversionHelper.ToInt32(parameters.TryGetItem("_ConnId").Value);
      int drucjobId = ConversionHelper.ToInt32(parameters.TryGetItem("_DruckjobId").Value);

      // If no row matches, the update changes nothing and the macro still returns normally; there
      // is no try/catch here, so a database error leaves as an exception.
      dp.Execute(base.Mandant.MainDevice, sqlStmtUpdateIstGedruckt,
        new { Mandant = base.Mandant.Id, ConnID=connId, DruckjobId=drucjobId });

      return parameters;


    }

    protected override void Prepare()
    {
    }
  }
}
