/*
 * Dispatches stock-data macro calls by the _Method parameter to two steps of setting a pallet
 * inactive: a preparation step and an execution step. Each handler checks its required parameters,
 * converts them, loads a new PalettenStamm for the shipping unit and document year, and calls the
 * matching operation on it. Handlers log and rethrow exceptions, and Execute turns them into
 * cancel and cancelMessage. Unknown methods pass the parameters back untouched. The two steps
 * share no state in this class; the caller carries the feedback and batch IDs from the first call
 * into the second.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataServices;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.Shared.ServiceModel.CoreBase;
using System;
using System.Linq;
using Renlarex.OfficeLine.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    /// <summary>
    /// Diverse Stammdaten-Methodne welche auf den Paletteninhalte ausgeführt werden
    /// </summary>
    public class VersandeinheitenStammMacros : MacroProcessBase
    {


        #region Properties
        /// <summary>
        /// Name des Makros
        /// </summary>
        protected override string Name
        {
            get { return "VersandeinheitenStammMacros"; }
        }
        #endregion // Properties

        #region Methods

        /// <summary>
        /// Führt das Makro aus
        /// </summary>
        /// <param name="parameters">Makro-Parameter</param>
        /// <param name="cancel">Flag, ob das Makro nicht ausgeführt werden soll</param>
        /// <param name="cancelMessage">Meldung, wenn der Vorgang nicht ausgeführt wurde</param>
        /// <returns>Ergebnis-Parameter</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Any exception from the checks or the handlers ends here. The host then gets the
            // parameters back with cancel set instead of a thrown error.
            try
            {
                #region Parameter prüfen


                // Only the presence of _Method is checked. An empty value passes this check and
                // ends in the default branch.
                if (!parameters.Any(p => p.Name == "_Method"))
                {
                    throw new ArgumentNullException("_Method", "Parameter '_Method' nicht vorhanden.");
                }
                #endregion // Parameter prüfen

                var calledMethod = parameters.TryGetItem("_Method").Value;

                // Case labels match the value exactly, including letter case, so for example
                // "executepaletteinaktivsetzen" falls to the default branch.
                switch (parameters.TryGetItem("_Method").Value)
                {
                    case "PreparePaletteInaktivSetzen":
                        //Vollständige Preparation
                        return HandlePreparePaletteInaktivSetzenPps(parameters, ref cancel, ref cancelMessage);

                    case "ExecutePaletteInaktivSetzen":
                        return HandleExecutePaletteInaktivSetzen(parameters, ref cancel, ref cancelMessage);
                        
                    // An unrecognised method is not treated as an error: cancel is cleared, the
                    // message emptied and the parameters returned unchanged.
                    default:
                        cancel = false;
                        cancelMessage = string.Empty;
                        return parameters;

                }


            }
            catch (Exception ex)
            {
                // Exceptions from a handler were already logged inside that handler and are logged
                // a second time here.
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }



        #endregion // Methods

        #region Protected Methods
        /// <summary>
        /// Daten für die Ausführung des Makros vorbereiten
        /// </summary>
        protected override void Prepare()
        {
            /******************************************************/
            /* In dieser Methode alle Daten vorbereiten, welche   */
            /* zur Ausführung des Makros erforderlich sind.       */
            /*                                                    */
            /* Der Zugriff z.B. auf das ArtikelSet soll nach      */
            /* Möglichkeit hier, bzw nur einmal im Makro erfolgen */
            /******************************************************/
        }
        #endregion // Protected Methods

        #region Private Methods

        /// <summary>
        /// Requires _Versandeinheit, _Belegjahr, _RueckmeldungID and _RueckmeldungBatchID, checked
        /// in that order. The first missing one throws ArgumentNullException, which Execute reports
        /// as a cancel with that message.
        /// </summary>
        private NamedParameters HandlePreparePaletteInaktivSetzenPps(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {

            try
            {
                if (!parameters.Any(p => p.Name == "_Versandeinheit"))
                {
                    throw new ArgumentNullException("_Versandeinheit", "Parameter '_Versandeinheit' nicht vorhanden.");
                }

                if (!parameters.Any(p => p.Name == "_Belegjahr"))
                {
                    throw new ArgumentNullException("_Belegjahr", "Parameter '_Belegjahr' nicht vorhanden.");
                }

                if (!parameters.Any(p => p.Name == "_RueckmeldungID"))
                {
                    throw new ArgumentNullException("_RueckmeldungID", "Parameter '_RueckmeldungID' nicht vorhanden.");
                }

                if (!parameters.Any(p => p.Name == "_RueckmeldungBatchID"))
                {
                    throw new ArgumentNullException("_RueckmeldungBatchID", "Parameter '_RueckmeldungBatchID' nicht vorhanden.");
                }

                long versandeinheit = Conversion.ToInt64(parameters.TryGetItem("_Versandeinheit").Value);
                short belegjahr = Conversion.ToInt16(parameters.TryGetItem("_Belegjahr").Value);
                int ppsRueckmeldungID = Conversion.ToInt32(parameters.TryGetItem("_RueckmeldungID").Value);
                int batchID = Conversion.ToInt32(parameters.TryGetItem("_RueckmeldungBatchID").Value);

                // A new PalettenStamm is created and loaded with Load(true) on every call, so
                // nothing about the pallet is cached between macro calls.
                var psManager = new PalettenStamm(this.Mandant, versandeinheit, belegjahr);
                psManager.Load(true);
                psManager.PrepareInaktivSetzen(ppsRueckmeldungID, batchID);

                // The IDs are written back as the decimal text of the converted integers.
                // ExecutePaletteInaktivSetzen requires them again as _RueckmeldungID and
                // _RueckmeldungBatchID. Because the ints are passed by value, the written values
                // are the ones parsed above.
                parameters.TryGetItem("_RueckmeldungID").Value = ppsRueckmeldungID.ToString();

                parameters.TryGetItem("_RueckmeldungBatchID").Value = batchID.ToString();

                return parameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // The exception is rethrown after logging, so Execute's catch sets cancel and the
                // message.
                throw ex;
            }
        }

        /// <summary>
        /// Needs six parameters, checked in this order: _Versandeinheit, _Belegjahr,
        /// _RueckmeldungID, _RueckmeldungBatchID, _DeletePpsFertigmeldung and _MitLagerentnahme.
        /// Only the first missing one is reported.
        /// </summary>
        private NamedParameters HandleExecutePaletteInaktivSetzen(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                if (!parameters.Any(p => p.Name == "_Versandeinheit"))
                {
                    throw new ArgumentNullException("_Versandeinheit", "Parameter '_Versandeinheit' nicht vorhanden.");
                }

                if (!parameters.Any(p => p.Name == "_Belegjahr"))
                {
                    throw new ArgumentNullException("_Belegjahr", "Parameter '_Belegjahr' nicht vorhanden.");
                }

                if (!parameters.Any(p => p.Name == "_RueckmeldungID"))
                {
                    throw new ArgumentNullException("_RueckmeldungID", "Parameter '_RueckmeldungID' nicht vorhanden.");
                }
                if (!parameters.Any(p => p.Name == "_RueckmeldungBatchID"))
                {
                    throw new ArgumentNullException("_RueckmeldungBatchID", "Parameter '_RueckmeldungBatchID' nicht vorhanden.");
                }

                if (!parameters.Any(p => p.Name == "_DeletePpsFertigmeldung"))
                {
                    throw new ArgumentNullException("_DeletePpsFertigmeldung", "Parameter '_DeletePpsFertigmeldung' nicht vorhanden.");
                }

                if (!parameters.Any(p => p.Name == "_MitLagerentnahme"))
                {
                    throw new ArgumentNullException("_MitLagerentnahme", "Parameter '_MitLagerentnahme' nicht vorhanden.");
                }

                long versandeinheit = Conversion.ToInt64(parameters.TryGetItem("_Versandeinheit").Value);
                short belegjahr = Conversion.ToInt16(parameters.TryGetItem("_Belegjahr").Value);
                int ppsRueckmeldungID = Conversion.ToInt32(parameters.TryGetItem("_RueckmeldungID").Value);
                int batchID = Conversion.ToInt32(parameters.TryGetItem("_RueckmeldungBatchID").Value);
                // Both flags must be present even when false. Their values are converted with
                // Conversion.ToBoolean.
                bool deletePpsFertigmeldung = Conversion.ToBoolean(parameters.TryGetItem("_DeletePpsFertigmeldung").Value);
                bool withLagerentnahme = Conversion.ToBoolean(parameters.TryGetItem("_MitLagerentnahme").Value);

                var psManager = new PalettenStamm(this.Mandant, versandeinheit, belegjahr);
                psManager.Load(true);
                // The argument order differs from the order of the checks: withLagerentnahme comes
                // before deletePpsFertigmeldung. Both are bool, so swapping them while editing
                // this call would still compile.
                psManager.ExecuteInaktivSetzen(ppsRueckmeldungID, batchID, withLagerentnahme, deletePpsFertigmeldung);

                // The incoming parameters are returned unchanged, since this handler writes
                // nothing back into them.
                return parameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
        }
        #endregion // Private Methods

    }
}
