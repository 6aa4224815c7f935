/*
 * Dispatches on the _Methode parameter to an ArtikelEANCreateDeleteManager, which receives the
 * Mandant, the parameters, the incoming cancel value and the method name. "Open" hands the
 * parameters to ExecuteOpen, and "Execute" runs ExecuteCreateDelete. The manager's Cancel and
 * CancelMessage then become this call's result.
 */
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    #region Klasse MacroProcessArtikelEANCreateDelete
    /// <summary>
    /// Erstellt oder löscht Artikel EAN anhand der übergebenen Kriterien
    /// </summary>
    public class MacroProcessArtikelEANCreateDelete : MacroProcessBase
    {
        #region Protected overrides

        protected override string Name
        {
            get { return "MacroProcessArtikelEANCreateDelete"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                string method = ConversionHelper.ToString(parameters.TryGetItem("_Methode").Value);
                ArtikelEANCreateDeleteManager manager = new ArtikelEANCreateDeleteManager(Mandant, parameters, cancel, method);

                // Any other _Methode value, including an empty one, runs neither manager method
                // but still copies the manager's cancel state back.
                switch (method)
                {
                    case "Open":
                        manager.ExecuteOpen(parameters);
                        break;
                    case "Execute":
                        manager.ExecuteCreateDelete();
                        break;
                }

                cancel = manager.Cancel;
                cancelMessage = manager.CancelMessage;
                return parameters;
            }
            catch (Exception exc)
            {
                // Exceptions from building or running the manager end here. The exception message
                // replaces whatever cancel state the manager held.
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
        #endregion
    }
    #endregion
}
