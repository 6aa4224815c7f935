/*
 * Reruns the disposition model for the Mandant in its current connection and transaction. A
 * multi-user semaphore guards the run so that only one run per Mandant proceeds at a time. The
 * plan horizon and tracking settings come from the security helper before the lock is requested.
 */
using System;
using System.Collections.Generic;

using Renlarex.Core.Data;
using Renlarex.Core.Logging;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.Services;

using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

using belnetor.Disposition;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Disposition.Helpers;
using Renlarex.Core.MultiUser;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
  public class DispoJobRestart : MacroProcessBase
  {
    protected override string Name { get { return "DispoJobRestart"; } }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        //setup model
        var model = new DisModel();
        int planhorizont = 0;
        bool durchlaufHorizont = false;
        List<TrackMessage> trackConfig = SecurityHelper.GetTrackConfig(Mandant, out planhorizont, out durchlaufHorizont);
        var MultiUserObjektname = "belnetor Disposition - DatenVorbereiten";
        // The lock is keyed by the fixed object name plus the Mandant id. NoWait makes a
        // concurrent request for the same Mandant fail at once instead of blocking.
        Semaphore semaphore = Mandant.MultiUserServiceMain.AquireSemaphore(MultiUserObjektname, Mandant.Id.ToString(), SemaphoreLockMode.NoWait);
        if (semaphore.Failed)
        {
          cancel = true;
          cancelMessage = "Disposition DatenVorbereiten kann nicht ausgeführt werden, da die Funktion für diesen Mandanten bereits von einem anderen Benutzer ausgeführt wird.";
          return parameters;
        }
        // Disposing the semaphore at the end of the using block releases the lock even when the
        // model throws. The catch below then reports the error.
        using (semaphore)
        {
          model.Execute(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), null, Mandant.Id, planhorizont, trackConfig, false);
        }

        cancel = false;
        cancelMessage = string.Empty;
        return parameters;
      }
      catch (Exception ex)
      {
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    protected override void Prepare()
    {
    }
  }
}
