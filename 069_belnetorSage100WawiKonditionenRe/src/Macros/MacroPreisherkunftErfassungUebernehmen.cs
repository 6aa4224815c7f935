/*
 * Puts an edited price-origin list into a price-origin capture object and sends the result back.
 * Both parts arrive as masked JSON parameters. Each is unmasked with MaskiereText(..., true) and
 * deserialized into a PreisherkunftErfassung and a PreisherkunftList. The list then replaces the
 * object's collection. The object is serialized, masked again and returned as
 * _PreisherkunftErfassungReturnJson. Blank input, a failed deserialization or an empty list throws
 * OfficeLineException 25020, which the catch turns into a cancel with that message.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Preisherkunft;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper;
using Newtonsoft.Json;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.Macros
{
  public class MacroPreisherkunftErfassungUebernehmen : MacroProcessBase
  {
    protected override string Name
    {
      get
      {
        return "MacroPreisherkunftErfassungUebernehmen";
      }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        string pkItemJson = parameters.TryGetItem("_BelnetorKonditionenPreisherkunftJson")?.Value;
        string pkItemJsonChanges = parameters.TryGetItem("_PreisherkunftListSaveJson")?.Value;

        string pkItemJson_Org = parameters.TryGetItem("_BelnetorKonditionenPreisherkunftJson")?.Value?.FormatUnQuoted();
        string pkItemJson_OrgChanges = parameters.TryGetItem("_PreisherkunftListSaveJson")?.Value?.FormatUnQuoted();

        PreisherkunftErfassung pkItem = null;
        PreisherkunftList pkItemChanges = null;

        // The blank check runs on the raw masked text, before any unmasking, so whitespace-only
        // input fails at once.
        if (String.IsNullOrWhiteSpace(pkItemJson))
        {
          throw new OfficeLineException(25020, string.Format("PreisherkunftItem aus Erfassung nicht vorhanden."));
        }
        // The text must be unmasked before deserialization; the true argument selects unmasking,
        // the same flag MacroMaskiereString takes from _Demaskieren.
        pkItemJson = ErfassungsHelper.MaskiereText(pkItemJson, true);
        pkItem = JsonConvert.DeserializeObject<PreisherkunftErfassung>(pkItemJson);
        if (pkItem == null)
        {
          throw new OfficeLineException(25020, string.Format("PreisherkunftItem aus Erfassung nicht vorhanden."));
        }

        if (String.IsNullOrWhiteSpace(pkItemJsonChanges))
        {
          throw new OfficeLineException(25020, string.Format("Geänderte PreisherkunftItem (Liste) aus Erfassung nicht vorhanden."));
        }
        pkItemJsonChanges = ErfassungsHelper.MaskiereText(pkItemJsonChanges, true);
        pkItemChanges = JsonConvert.DeserializeObject<PreisherkunftList>(pkItemJsonChanges);
        // An empty list is rejected just like a null one, so at least one changed entry is
        // required.
        if (pkItemChanges == null || !pkItemChanges.Any())
        {
          throw new OfficeLineException(25020, string.Format("Geänderte PreisherkunftItem (Liste) aus Erfassung nicht vorhanden."));
        }


        string returnJson = null;

        // The whole collection is replaced by the changed list, with no per-entry merge against
        // the existing entries.
        pkItem.PreisherkunftCollection = pkItemChanges;
        // The list JSON is stored in its unmasked form, as it was just deserialized.
        pkItem.PreisherkunftListSaveJson = pkItemJsonChanges;
        var itemtmp = JsonConvert.SerializeObject(pkItem);
        // The result is masked again with false, the reverse of the unmasking applied to both
        // inputs.
        returnJson = ErfassungsHelper.MaskiereText(itemtmp, false);

        var returnParameters = new NamedParameters();
        returnParameters.Add(new NamedParameter("_PreisherkunftErfassungReturnJson", returnJson, DataTypeSimple.String));
        return returnParameters;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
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
