using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;
using Renlarex.OfficeLine.Wawi.Basic;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Macros
{
    /// <summary>
    /// Class LieferterminVerschiebungExecute.
    /// Implements the <see cref="MacroProcessBase" />.
    /// </summary>
    /// <seealso cref="MacroProcessBase" />
    public class LieferterminVerschiebungExecute : MacroProcessBase
    {
        #region MacroProcessBase implementation

        /// <summary>
        /// Gets the name of the macro.
        /// </summary>
        protected override string Name
        {
            get { return "LieferterminVerschiebungExecute"; }
        }

        /// <summary>
        /// Executes the macro.
        /// </summary>
        /// <param name="parameters">A list with input parameters.</param>
        /// <param name="cancel">If true, the process is canceled.</param>
        /// <param name="cancelMessage">The message if a cancel occurs.</param>
        /// <returns>The output parameters.</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                //Pflichtattribute prüfen
                if (!parameters.Any(p => p.Name == "$Me($IndexSelected).BelID"))
                {
                    // The selected document IDs are required. The exception is caught below and
                    // turned into a cancel.
                    throw new ArgumentNullException("$Me($IndexSelected).BelID");
                }

                var belIdParameter = parameters.TryGetItem("$Me($IndexSelected).BelID");

                // Each selected document gets its own manager in the Execute state. If one fails,
                // the loop stops, and documents already shifted are not rolled back.
                foreach (var p in belIdParameter.ValueList)
                {
                    //Bestimmungsgemässe Nutzung des LSV-Managers
                    var lieferscheinVerschiebungManager = new VerfuegbarkeitLieferterminVerschiebungManager(this.Mandant, new Message())
                    {
                        LieferscheinVerschiebungStatus = Enums.LieferscheinVerschiebungStatus.Execute
                    };

                    lieferscheinVerschiebungManager.Execute(p.Value.ToInt32());
                }

                return parameters;
            }
            catch (Exception ex)
            {
                //Aussagekräftige Fehlermeldung zurückgeben
                cancel = true;
                // Errors are reported through cancel and cancelMessage and are not thrown on to
                // the caller.
                cancelMessage = ex.Message;

                return parameters;
            }
        }

        /// <summary>
        /// Prepares the macro execution.
        /// </summary>
        protected override void Prepare()
        {
        }
        #endregion
    }
}
