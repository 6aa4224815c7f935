/*
 * Runs BelegFreigabe for one KommLager id on a given connection. All four underscore parameters
 * are required. _ConnId goes to the builder's constructor, and the _PrepareData and _ExecuteData
 * flags are set on the builder before the Freigabe starts.
 */
using System;
using System.Linq;
using belnetor.Sage100.Wawi.Mde.Freigabe.Builders;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeKommLagerExecute : MacroProcessBase
    {
        protected override string Name
        { get { return "MdeKommLagerExecute"; } }


        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "_Id")) throw new ArgumentNullException("_Id");
                if (!parameters.Any(p => p.Name == "_ConnId")) throw new ArgumentNullException("_ConnId");
                if (!parameters.Any(p => p.Name == "_PrepareData")) throw new ArgumentNullException("_PrepareData");
                if (!parameters.Any(p => p.Name == "_ExecuteData")) throw new ArgumentNullException("_ExecuteData");


                var buildFreigabeKommLager = new MdeBuildFreigabeKommLager(Mandant, ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_ConnId").Value.ToInt32())
                {
                    // The object initializer sets both flags right after construction, so they are
                    // in place when BelegFreigabe runs.
                    PrepareData = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_PrepareData").Value.ToBoolean(),
                    ExecuteData = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_ExecuteData").Value.ToBoolean()
                };


                // BelegFreigabe takes a collection of ids, so the single _Id is wrapped in a
                // one-element array.
                buildFreigabeKommLager.BelegFreigabe(new[] { ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_Id").Value.ToInt32() });
                // Collected errors set cancel, with their summary as the message; a thrown
                // exception is handled by the catch instead.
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
