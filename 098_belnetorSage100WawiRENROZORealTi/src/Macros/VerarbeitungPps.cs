/*
 * Runs a VerarbeitenPpsJob for the current Mandant as a macro step, passing the parameters through
 * unchanged.
 */
using System;

using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

using belnetor.Sage100.Wawi.RENROZO.Jobs;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.Macros
{
    public class VerarbeitungPps : MacroProcessBase
    {
        protected override string Name
        {
            get { return "VerarbeitungPps"; }
        }

        protected override NamedParameters Execute( NamedParameters parameters, ref bool cancel, ref string cancelMessage )
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;
                var job = new VerarbeitenPpsJob( Mandant );
                job.Execute();
                return parameters;
            }
            catch(Exception ex)
            {
                // An exception from the job is not rethrown; it cancels the macro and becomes the
                // cancel message, while the parameters are still returned to the caller.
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
