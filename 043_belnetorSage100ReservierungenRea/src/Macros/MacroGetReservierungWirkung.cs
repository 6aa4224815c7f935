/*
 * Determines the reservation Wirkung of a document through ReservierungDataAbf.GetWirkung and
 * returns it as the 16-bit parameter _ReservierungWirkung. Execute requires _BelegKennzeichen and
 * _HandleReferenzbeleg, and at least one of _Erfassungsart and _Dispositionstyp. When only
 * _Dispositionstyp is supplied, it is mapped to an Erfassungsart before the lookup, and
 * unsupported types raise NotSupportedException. Every failure is caught, logged and reported
 * through cancel and cancelMessage, with the input parameters returned. Prepare only traces.
 */
using belnetor.Sage100.Integration.Logging;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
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
    /// Es wird die Reservierungswirkugn ermittelt.
    /// </summary>
    public class MacroGetReservierungWirkung : MacroProcessBase
    {
        /// <summary>
        /// Bezeichnung des Macros
        /// </summary>
        protected override string Name
        {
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
                var pMethodName = parameters.TryGetItem("_MethodName");
                var pErfassungsart = parameters.TryGetItem("_Erfassungsart");
                var pDispositionstyp = parameters.TryGetItem("_Dispositionstyp");
                var pBelegKennzeichen = parameters.TryGetItem("_BelegKennzeichen");
                var pHandleReferenzbeleg = parameters.TryGetItem("_HandleReferenzbeleg");

                // Only this pair check is combined; _BelegKennzeichen and _HandleReferenzbeleg
                // below are each mandatory on their own.
                if ((pErfassungsart == null || string.IsNullOrWhiteSpace(pErfassungsart.Value)) && (pDispositionstyp == null || string.IsNullOrWhiteSpace(pDispositionstyp.Value)))
                {
                    throw new ArgumentException("Parameter '_Erfassungsart' und/oder '_Dispositionstyp' nicht angegeben.");
                }

                if (pBelegKennzeichen == null || string.IsNullOrWhiteSpace(pBelegKennzeichen.Value))
                {
                    throw new ArgumentException("Parameter '_BelegKennzeichen' nicht angegeben.");
                }

                if (pHandleReferenzbeleg == null || string.IsNullOrWhiteSpace(pHandleReferenzbeleg.Value))
                {
                    throw new ArgumentException("Parameter '_HandleReferenzbeleg' nicht angegeben.");
                }

                // The zero default does not survive as a fallback: the pair check guarantees that
                // either _Erfassungsart is parsed here or _Dispositionstyp is mapped below. A zero
                // arrives only if _Erfassungsart itself parses to 0.
                Erfassungsart erfassungsart = (Erfassungsart)0;
                if ((pErfassungsart != null) && !string.IsNullOrWhiteSpace(pErfassungsart.Value))
                    erfassungsart = (Erfassungsart)pErfassungsart.GetInt32();

                //WORKAROUND 910
                //Wird nicht bei allen Objekten der Erfassungsart im Customizing mitgegeben, daher Mapping
                if ((pErfassungsart == null || string.IsNullOrWhiteSpace(pErfassungsart.Value)) && (pDispositionstyp != null && !string.IsNullOrWhiteSpace(pDispositionstyp.Value)))
                {
                    DispositionsTyp dispoTyp = (DispositionsTyp)pDispositionstyp.GetInt32();
                    // Bedarf maps to Auftrag and Bestand maps to Angebot, so a _Dispositionstyp
                    // that casts to Bestand makes the lookup run as Angebot. Any other value,
                    // including numbers outside the enum, reaches the default branch and cancels
                    // the macro.
                    switch(dispoTyp)
                    {
                        case DispositionsTyp.Bedarf:
                            erfassungsart = Erfassungsart.Auftrag;
                            break;
                        case DispositionsTyp.Bestand:
                            erfassungsart = Erfassungsart.Angebot;
                            break;
                        default:
                            throw new NotSupportedException(string.Format("DispositionsTyp '{0}' nicht unterstützt.", dispoTyp));
                    }
                }



                // The reference handle is parsed only after validation, so a blank value has
                // already been rejected with its own specific message.
                int handleRefBelegInt = pHandleReferenzbeleg.GetInt32();


                var wirkung = ReservierungDataAbf.GetWirkung(Mandant, erfassungsart, pBelegKennzeichen.Value, handleRefBelegInt);
                // The Wirkung is narrowed to short to match the tInt16 type of the output
                // parameter, and the caller receives its decimal text.
                short retVal = (short)wirkung;

                NamedParameters outputParameters = new NamedParameters();
                outputParameters.Add(new NamedParameter("_ReservierungWirkung", retVal.ToString(), DataTypeSimple.tInt16));

                return outputParameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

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
