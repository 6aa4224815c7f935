/*
 * Changes the quantity and memo of one existing prepared position, identified by pRecordKey,
 * through MdeBuildFreigabeKommLager. pRecordKey and pMenge must be present. Errors collected by
 * the builder or thrown during the call end in cancel = true with a message.
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Freigabe.Builders;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{

    public class MdeKommLagerChangePos : MacroProcessBase
    {
        protected override string Name
        { get { return "MdeKommLagerChangePos"; } }


        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "pRecordKey")) throw new ArgumentNullException("pRecordKey");
                if (!parameters.Any(p => p.Name == "pMenge")) throw new ArgumentNullException("pMenge");

                // The record key is passed on unquoted as the prepared position's id and is not
                // converted to a number.
                var freigabeVorbelegtPositionId = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pRecordKey").Value.FormatUnQuoted();
                var buildFreigabeKommLager = new MdeBuildFreigabeKommLager(Mandant);
                buildFreigabeKommLager.ChangePreparedPosition(
                    freigabeVorbelegtPositionId,
                    ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pMenge").Value.ToDecimal(),
                    ((DataContainerSet<NamedParameter>)parameters).TryGetItem("pMemo").Value.FormatUnQuoted().ToString());
                // cancel follows the builder's Errors after the call, so collected errors cancel
                // the macro even though nothing was thrown.
                cancel = buildFreigabeKommLager.Errors.Any();
                cancelMessage = buildFreigabeKommLager.Errors.GetDescriptionSummary();

                return parameters;
            }
            catch (Exception e)
            {
                cancel = true;
                cancelMessage = e.Message;
                return parameters;
            }
        }



        protected override void Prepare()
        {
        }
    }
}
