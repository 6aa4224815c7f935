using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Macros
{
    /// <summary>
    /// Macro that saves the initial daily quantities for the client. An error is turned into a
    /// cancel with a message instead of being thrown.
    /// </summary>
    public class MengeHeuteSaveInitial : MacroProcessBase
    {
        #region MacroProcessBase implementation

        /// <summary>
        /// Gets the name of the macro.
        /// </summary>
        protected override string Name
        {
            get { return "MengeHeuteSaveInitial"; }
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

                VerfuegbarkeitArtikelData.SaveInitial(this.Mandant);

                return parameters;
            }
            catch (Exception ex)
            {
                //Aussagekräftige Fehlermeldung zurückgeben
                cancel = true;
                // The exception text goes back to the user as the cancel message. The stack trace
                // is not logged here.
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
