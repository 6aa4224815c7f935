/*
 * Answers, for one macro call, whether reservations apply to a Belegart. Execute reads four named
 * parameters and needs at least one of _Erfassungsart and _BelegKennzeichen, and at least one of
 * _Konto and _Artikelnummer. It passes them with the current Mandant to
 * ReservierungDataAbf.BelegartMitReservierung and returns a new parameter set that holds only
 * _MitReservierung. Any exception, including the validation errors, is logged and turned into a
 * cancel with the exception message, and the input parameters are returned. Prepare only writes a
 * verbose trace.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;


namespace belnetor.Sage100.Reservierungen.RealTimeData.Macros
{
    /// <summary>
    /// Es wird der Reservierungsmodus auf Belegarten verwendet.
    /// </summary>
    public class MacroGetBelegartReservierungModus : MacroProcessBase
    {
        /// <summary>
        /// Bezeichnung des Macros
        /// </summary>
        protected override string Name
        {
            // The name comes from the runtime type, so the trace messages carry the class name of
            // the instance.
            get { return this.GetType().Name; }
        }

        /// <summary>
        /// Methode zum Ausführen des Macros
        /// </summary>
        /// <param name="parameters">Eingabeparameter für das Macro</param>
        /// <param name="cancel">Abruch der Ausführung der Makros (out)</param>
        /// <param name="cancelMessage">Meldung bei Abbruch</param>
        /// <returns>Parameter für Rückgabe nach dem Aufruf des Macros</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("MacroProcess.Execute '" + Name + "'");

            try
            {
                var pErfassungsart = parameters.TryGetItem("_Erfassungsart");
                var pBelegKennzeichen = parameters.TryGetItem("_BelegKennzeichen");
                var pKonto = parameters.TryGetItem("_Konto");
                var pArtikelnummer = parameters.TryGetItem("_Artikelnummer");

                // The call fails only when both members of a pair are missing or blank; for
                // example, a blank _Erfassungsart with a set _BelegKennzeichen passes this check.
                if ((pErfassungsart == null || string.IsNullOrWhiteSpace(pErfassungsart.Value)) && (pBelegKennzeichen == null || string.IsNullOrWhiteSpace(pBelegKennzeichen.Value)))
                {
                    throw new ArgumentException("Parameter '_Erfassungsart' und/oder '_BelegKennzeichen' nicht angegeben.");
                }

                if ((pKonto == null || string.IsNullOrWhiteSpace(pKonto.Value)) && (pArtikelnummer == null || string.IsNullOrWhiteSpace(pArtikelnummer.Value)))
                {
                    throw new ArgumentException("Parameter '_Konto' und/oder '_Artikelnummer' nicht angegeben.");
                }

                // Zero is the default when _Erfassungsart is absent or blank, so in that case the
                // data layer receives the enum's zero value instead of a parsed one.
                Erfassungsart erfassungsart = (Erfassungsart)0;
                if ((pErfassungsart != null) && !string.IsNullOrWhiteSpace(pErfassungsart.Value))
                    erfassungsart = (Erfassungsart)pErfassungsart.GetInt32();


                // Any of the three parameters that is absent at this point is passed on as null.
                var retVal = ReservierungDataAbf.BelegartMitReservierung(Mandant, pBelegKennzeichen != null ? pBelegKennzeichen.Value : null, pKonto != null ? pKonto.Value : null, pArtikelnummer != null ? pArtikelnummer.Value : null, erfassungsart);

                NamedParameters outputParameters = new NamedParameters();
                // The boolean is written as its ToString text, "True" or "False", and typed as
                // tBoolean for the caller.
                outputParameters.Add(new NamedParameter("_MitReservierung", retVal.ToString(), DataTypeSimple.tBoolean));

                return outputParameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

                // Setting cancel aborts the macro execution, and cancelMessage carries the
                // exception text, such as the ArgumentException messages from the checks above.
                cancel = true;
                cancelMessage = ex.Message;

                return parameters;
            }
        }


        /// <summary>
        /// vorbereitender Code des Macros
        /// </summary>
        protected override void Prepare()
        {
            TraceLog.LogVerbose("MacroProcess.Prepare '" + Name + "'");
        }
    }
}
