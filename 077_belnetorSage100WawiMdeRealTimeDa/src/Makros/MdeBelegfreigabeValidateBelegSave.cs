/*
 * Flags, before saving, whether the selected document already has Abf documents with MDE target
 * documents. It looks these up through BelegFreigabeData for the reference type derived from the
 * capture mode. When any are found, it sets _FreigabeVorhanden to -1. Otherwise, or when the id is
 * not positive, the parameters are returned unchanged.
 */
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeBelegfreigabeValidateBelegSave : MacroProcessBase
    {
        protected override string Name => "MdeBelegfreigabeValidateBelegSave";

        protected override NamedParameters Execute(NamedParameters parameters, ref Boolean cancel, ref String cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "_BelIdSelected")) { throw new ArgumentNullException("_BelIdSelected"); }
                if (!parameters.Any(p => p.Name == "_Erfassungsart")) { throw new ArgumentNullException("_Erfassungsart"); }

                // _BelIdSelected is read as a single integer id.
                var belId = parameters.TryGetItem("_BelIdSelected").Value.ToInt32();

                // Zero or negative ids end the check early, without setting _FreigabeVorhanden.
                if (belId <= 0) { return parameters; }

                var erfassungsart = parameters.TryGetItem("_Erfassungsart").Value.ToInt16();

                var referenzTyp = FreigabeHelper.GetReferenzTyp(erfassungsart);

                var abfBelIdMdeBelegKeys = BelegFreigabeData.GetAbfBelIdsWithMdeSollbelege(Mandant, new int[] { belId }, referenzTyp);

                if (!abfBelIdMdeBelegKeys.Any()) { return parameters; }

                // Only -1 is ever written here. No match leaves any existing value in place rather
                // than resetting it to 0.
                parameters.SetParameter("_FreigabeVorhanden", -1);

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare() { }
    }
}
