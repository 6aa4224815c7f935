/*
 * Deletes every selected prepared position of a KommLager in one builder call. The selection
 * arrives as the value list of the $Me($IndexSelected).RecordKey parameter. Each entry's value is
 * unquoted and collected as a string id.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Freigabe.Builders;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeKommLagerDeletePos : MacroProcessBase
    {
        protected override string Name
        { get { return "MdeKommLagerDeletePos"; } }


        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "$Me($IndexSelected).RecordKey")) throw new ArgumentNullException("$Me($IndexSelected).RecordKey");


                // ValueList holds one entry per selected position, so several rows are deleted
                // together, and Select with AddRange keeps the ids in the list's order.
                NamedParameters keys = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("$Me($IndexSelected).RecordKey").ValueList; //alle selektierten Positionen
                List<string> freigabeVorbelegtPositionIds = new List<string>();
                freigabeVorbelegtPositionIds.AddRange(keys.Select(b => b.Value.FormatUnQuoted()));


                var buildFreigabeKommLager = new MdeBuildFreigabeKommLager(Mandant);
                buildFreigabeKommLager.DeletePreparedPosition(freigabeVorbelegtPositionIds);
                // Any error collected by the builder cancels the macro, with the summary as its
                // message.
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
