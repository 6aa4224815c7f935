/*
 * Writes one user's disposition statistics back to the master data by calling SaveToStammdaten for
 * the current mandant. The user comes from _Benutzer when that parameter exists; otherwise an
 * empty name is passed on. Any exception becomes a cancel carrying its message, and the parameters
 * are returned unchanged.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros;

public class DispoStammdatenUpdate : MacroProcessBase
{
  protected override string Name => nameof (DispoStammdatenUpdate);

  protected override NamedParameters Execute(
    NamedParameters parameters,
    ref bool cancel,
    ref string cancelMessage)
  {
    try
    {
      string userName = "";
      if (parameters.Any<NamedParameter>((Func<NamedParameter, bool>) (p => p.Name == "_Benutzer")))
        userName = Renlarex.Core.Tools.ConversionHelper.ToString((object) parameters.TryGetItem("_Benutzer")?.Value);
      belnetor.Sage100.Wawi.Disposition.BusinessProcess.DisArtikelStatistikBenutzer.SaveToStammdaten(this.Mandant, this.Mandant.Id, userName);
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
