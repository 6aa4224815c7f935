using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Belegsteuerung.BusinessLogic
{
    /// <summary>
    /// Business-Logik für Belege.
    /// </summary>
    public class BelegManager
    {
        /// <summary>
        /// Set once in the constructor and used for every user-property lookup, entity access and
        /// source-document load in this class.
        /// </summary>
        private readonly Mandant _mandant;

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="mandant">Mandanten-Objekt</param>
        public BelegManager(Mandant mandant)
        {
            _mandant = mandant;
        }


        #region Liefertermin

        /// <summary>
        /// Validieren, ob der Liefertermin im Beleg & Position vom Beleg Vorgang (Voll/Verrechnet) übernommen werden soll.
        /// </summary>
        /// <param name="beleg">Beleg</param>
        /// <returns>true/false</returns>
        public bool ValidateUebernahmeLiefertermin(Beleg beleg)
        {
            // Reads the document type's user property; ConversionHelper turns its raw value into a
            // bool, so the property decides the result.
            return ConversionHelper.ToBoolean(beleg.Belegart.UserProperties(_mandant)["USER_UebernahmeLieferterminAusVorbeleg"].Value);
        }

        /// <summary>
        /// Verarbeitung übernahme Liefertermin beim neuen Beleg (Vorgang.Vollrechnung und Vorgang.Teilrechnung).
        /// </summary>
        /// <param name="belegDest">Neuer Beleg</param>
        public void ProceedVorgangUebernahmeLiefertermin(Beleg belegDest)
        {
            // Uses the new document's own reference handle as the source, which makes this the
            // standard path for full and partial invoices.
            ProceedBelegUebernahmeLiefertermin(belegDest, belegDest.HandleReferenzbeleg);
        }

        /// <summary>
        /// Verarbeitung übernahme Liefertermin beim neuen Beleg (Vorgang.Vollrechnung und Vorgang.Teilrechnung).
        /// </summary>
        /// <param name="belegDest">Neuer Beleg</param>
        /// <param name="belIdSource">ID der Originalbeleges</param>
        public void ProceedBelegUebernahmeLiefertermin(Beleg belegDest, int belIdSource)
        {
            try
            {
                /* Abfrage des Flags sollte eigentlich not required sein
                 * Aber diese Prozedur kann auch aus einem eigenen Workflow heraus 
                 * aufgerufen werden Bspw. beim HitchHikingWorkflow
                 */

                if (!ValidateUebernahmeLiefertermin(belegDest))
                {
                    // Returning early means the caller gets no sign that nothing was copied except
                    // this warning in the trace log.
                    TraceLog.LogWarning("Methode ValidateUebernahmeLiefertermin Returns False");
                    return;
                }

                TraceLog.LogVerbose("Methode ProceedUebernahmeLiefertermin BEGIN");
                // Loads the source with the destination's capture type, not the source's own.
                Beleg belegSource = GetSourceBeleg(belIdSource, belegDest.Erfassungsart);
                // Passing true copies the header date and then the matching article positions as
                // well.
                ChangeLiefertermin(belegDest, belegSource, true);
            }
            catch(Exception ex)
            {
                TraceLog.LogException(ex);
                // Rethrowing with "throw ex" resets the stack trace to this method, so the log
                // entry just above holds the original trace.
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("Methode ProceedUebernahmeLiefertermin END");
            }
        }

        /// <summary>
        /// Verarbeitung übernahme Liefertermin bei der neuen BelegPosition (Vorgang.LOSRechnung).
        /// </summary>
        /// <param name="belegPosition">Position im neuen Beleg</param>
        public void ProceedVorgangUebernahmeLiefertermin(BelegPosition belegPosition)
        {
            try
            {
                /* Abfrage des Flags sollte eigentlich not required sein
                 * Aber diese Prozedur kann auch aus einem eigenen Workflow heraus 
                 * aufgerufen werden Bspw. beim HitchHikingWorkflow
                 */

                if (!ValidateUebernahmeLiefertermin(belegPosition.Parent))
                {
                    TraceLog.LogWarning("Methode ValidateUebernahmeLiefertermin Returns False");
                    return;
                }

                TraceLog.LogVerbose("Methode ProceedVorgangUebernahmeLiefertermin BEGIN");
                // The source document is loaded once for every position passed in, so calling this
                // for many positions loads the same reference document again each time.
                Beleg belegSource = GetSourceBeleg(belegPosition.Parent.HandleReferenzbeleg, belegPosition.Parent.Erfassungsart);
                // Only this one position is updated here; the document header keeps its own date.
                ChangeLiefertermin(belegPosition, belegSource);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("Methode ProceedVorgangUebernahmeLiefertermin END");
            }
        }

        /// <summary>
        /// Liefertermin übernehmen (Beleg & BelegPositionen).
        /// </summary>
        /// <param name="belegDest">Beleg mit BelegPositionen</param>
        /// <param name="belegSource">Beleg mit BelegPositionen</param>
        /// <param name="mitPos">true/false Positionen mitrechnen</param>
        private void ChangeLiefertermin(Beleg belegDest, Beleg belegSource, bool mitPos)
        {
            if (belegSource == null)
                return;

            // The delivery date and delivery week are always copied together so the two stay
            // consistent.
            belegDest.Liefertermin = belegSource.Liefertermin;
            belegDest.Lieferwoche = belegSource.Lieferwoche;

            // With mitPos false only the header changes and the positions keep their own dates.
            if (!mitPos)
                return;

            // Only article positions are touched; free-text, labour and other position types keep
            // their dates.
            foreach (BelegPosition belPosDest in belegDest.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                ChangeLiefertermin(belPosDest, belegSource);
        }
        /// <summary>
        /// Liefertermin übernehmen (Beleg & BelegPositionen).
        /// </summary>
        /// <param name="belPosDest">Position im Beleg mit BelegPositionen</param>
        /// <param name="belegSource">Beleg mit BelegPositionen</param>
        private void ChangeLiefertermin(BelegPosition belPosDest, Beleg belegSource)
        {
            // A null position is skipped so the loop over positions never throws here.
            if (belPosDest == null || belegSource == null)
                return;

            // Destination and source positions are matched on the process position handle, not on
            // position number or order, so moved or deleted positions do not shift the match.
            BelegPosition belPosSource = belegSource.Positionen.FirstOrDefault(p => p.VorgangspositionsHandle == belPosDest.VorgangspositionsHandle);
            // Positions with no source match, or whose source has a blank article number, keep
            // their current date.
            if (belPosSource == null || string.IsNullOrWhiteSpace(belPosSource.Artikelnummer))
                return;

            belPosDest.Liefertermin = belPosSource.Liefertermin;
            belPosDest.Lieferwoche = belPosSource.Lieferwoche;
        }

        #endregion


        #region Frendwaehrung/Wechselkurs

        /// <summary>
        /// Validieren, ob die Fremdwährung/Wechselkurs im Beleg & Position vom Beleg Vorgang (Voll/Verrechnet) übernommen werden soll.
        /// </summary>
        /// <param name="beleg">Beleg</param>
        /// <returns>true/false</returns>
        public bool ValidateUebernahmeFremdWkz(Beleg beleg)
        {
            return ConversionHelper.ToBoolean(beleg.Belegart.UserProperties(_mandant)["USER_UebernahmeWkzAusVorbeleg"].Value);
        }

        /// <summary>
        /// Verarbeitung übernahme Fremdwährung/Wechselkurses beim neuen Beleg (Vorgang.Vollrechnung und Vorgang.Teilrechnung).
        /// </summary>
        /// <param name="belegDest">Neuer Beleg</param>
        public void ProceedVorgangUebernahmeFremdWkz(Beleg belegDest)
        {
            ProceedBelegUebernahmeFremdWkz(belegDest, belegDest.HandleReferenzbeleg);
        }

        /// <summary>
        /// Verarbeitung übernahme Fremdwährung/Wechselkurses beim neuen Beleg (Vorgang.Vollrechnung und Vorgang.Teilrechnung).
        /// </summary>
        /// <param name="belegDest">Neuer Beleg</param>
        /// <param name="belIdSource">ID der Originalbeleges</param>
        public void ProceedBelegUebernahmeFremdWkz(Beleg belegDest, int belIdSource)
        {
            try
            {
                /* Abfrage des Flags sollte eigentlich not required sein
                 * Aber diese Prozedur kann auch aus einem eigenen Workflow heraus 
                 * aufgerufen werden Bspw. beim HitchHikingWorkflow
                 */

                if (!ValidateUebernahmeFremdWkz(belegDest))
                {
                    TraceLog.LogWarning("Methode ValidateUebernahmeFremdWkz Returns False");
                    return;
                }

                TraceLog.LogVerbose("Methode ProceedUebernahmeFremdWkz BEGIN");
                Beleg belegSource = GetSourceBeleg(belIdSource, belegDest.Erfassungsart);
                // The mitPos argument is passed but the method reads only header fields, so
                // positions are never changed here.
                ChangeFremdWkz(belegDest, belegSource, true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("Methode ProceedUebernahmeFremdWkz END");
            }
        }

        /// <summary>
        /// Fremdwährung/Wechselkurses übernehmen (Beleg).
        /// </summary>
        /// <param name="belegDest">Beleg mit BelegPositionen</param>
        /// <param name="belegSource">Beleg mit BelegPositionen</param>
        /// <param name="mitPos">true/false Positionen mitrechnen</param>
        private void ChangeFremdWkz(Beleg belegDest, Beleg belegSource, bool mitPos)
        {
            if (belegSource == null)
                return;

            // Currency code and rate are copied together so the rate always belongs to the
            // currency it is set with.
            belegDest.Wkz = belegSource.Wkz;
            belegDest.Fremdwaehrungskurs = belegSource.Fremdwaehrungskurs;
        }

        #endregion


        #region Zuschläge

        /// <summary>
        /// Validieren, ob die Zuschläge im Beleg vom Beleg Vorgang (Voll/Verrechnet) übernommen werden sollen
        /// </summary>
        /// <param name="beleg">Beleg</param>
        /// <returns>true/false</returns>
        public bool ValidateUebernahmeZuschlaege(Beleg beleg)
        {
            // Surcharges are copied only when both the document type and the customer/supplier
            // account are switched on; the document-type check runs first and skips the account
            // lookup when it fails.
            if (!ConversionHelper.ToBoolean(beleg.Belegart.UserProperties(_mandant)["USER_UebernahmeZuschlagVorbeleg"].Value))
                return false;

            // Looks up the account from the document's A0Konto within the current mandant.
            KontokorrentItem kontokorrentItem = _mandant.MainDevice.Entities.Kontokorrent.GetItem(beleg.A0Konto, _mandant.Id);
            if (!ConversionHelper.ToBoolean(kontokorrentItem.UserDefinedFields["USER_UebernahmeZuschlagVorbeleg"].Value))
                return false;
            return true;
        }

        /// <summary>
        /// Verarbeitung übernahme Zuschlage beim neuen Beleg (Vorgang.Vollrechnung und Vorgang.Teilrechnung)
        /// </summary>
        /// <param name="belegDest">Neuer Beleg</param>
        public void ProceedVorgangUebernahmeZuschlaege(Beleg belegDest)
        {
            ProceedBelegUebernahmeZuschlaege(belegDest, belegDest.HandleReferenzbeleg);
        }

        /// <summary>
        /// Verarbeitung übernahme Zuschlage beim neuen Beleg (Vorgang.Vollrechnung und Vorgang.Teilrechnung)
        /// </summary>
        /// <param name="belegDest">Neuer Beleg</param>
        /// <param name="belIdSource">ID der Originalbeleges</param>
        public void ProceedBelegUebernahmeZuschlaege(Beleg belegDest, int belIdSource)
        {
            try
            {
                /* Abfrage des Flags sollte eigentlich not required sein
                 * Aber diese Prozedur kann auch aus einem eigenen Workflow heraus 
                 * aufgerufen werden Bspw. beim HitchHikingWorkflow
                 */
                if (!ValidateUebernahmeZuschlaege(belegDest))
                {
                    TraceLog.LogWarning("Methode ProceedBelegUebernahmeZuschlaege Returns False");
                    return;
                }

                TraceLog.LogVerbose("Methode ProceedBelegUebernahmeZuschlaege BEGIN");
                Beleg belegSource = GetSourceBeleg(belIdSource, belegDest.Erfassungsart);
                UebernahmeZuschlaege(belegDest, belegSource);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
            finally
            {
                TraceLog.LogVerbose("Methode ProceedBelegUebernahmeZuschlaege END");
            }
        }

        /// <summary>
        /// Zuschläge uebernehmen (Beleg).
        /// </summary>
        /// <param name="belegDest">Beleg</param>
        /// <param name="belegSource">Beleg</param>
        private void UebernahmeZuschlaege(Beleg belegDest, Beleg belegSource)
        {
            if (belegSource == null)
                return;

            // A new collection replaces any surcharges already on the destination, so they are
            // dropped, not merged.
            belegDest.Zuschlaege = new BelegZuschlagCollection();
            belegDest.Zuschlaege.AddRange(belegSource.Zuschlaege);
            // Recalculates totals so the copied surcharges show up in the document sums right
            // away.
            belegDest.Calculate(false, true);
        }

        #endregion


        #region Tools

        private Beleg GetSourceBeleg(int belIdSource, Erfassungsart erfassungsart)
        {
            // Creates a new document object and loads it by handle; the source is reloaded on
            // every call and not cached.
            var beleg = new Beleg(_mandant, erfassungsart);
            if (!beleg.Load(belIdSource))
                return null;
            return beleg;
        }

        #endregion
    }
}
