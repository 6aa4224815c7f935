/*
 * Dispatches a library call by its function name. For "InitWareneinsatzIn", when the macro temp
 * variables exist and hold "_JobID", it reads the job and connection numbers and fills the
 * "WareneinsatzIn_Test" child of Data with a new empty set.
 */
using System;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.AppLibraryCalls
{
    [Obsolete]
    public class AppLibraryWareneinsatz : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (this.FunctionName)
                {
                    case "InitWareneinsatzIn":
                        if (MacroTempVars != null && MacroTempVars.ContainsKey("_JobID"))
                        {
                            var jobID = ConversionHelper.ToInt32(MacroTempVars["_JobID"].ToString());
                            var ConnID = ConversionHelper.ToInt32(MacroTempVars["_ConnID"].ToString());
                            var test2 = new DataContainerSet();
                            this.Data.FillChild("WareneinsatzIn_Test", test2);
                        }
                        break;
                }

                // Any other function name also ends here, so an empty string means the call went
                // through.
                return string.Empty;
            }
            catch (Exception ex)
            {
                // Failures come back as the exception message in the return value rather than
                // being thrown.
                return ex.Message;
            }
        }
    }
}
