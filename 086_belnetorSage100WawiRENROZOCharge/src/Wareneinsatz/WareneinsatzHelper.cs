/*
 * Entry points that write a batch's goods usage into the usage table and read it back.
 * FillWareneinsatz writes one direction under a job id and takes a fresh id when none is given.
 * GetWareneinsatzContainer writes both directions with fixed options, reads the rows of each job
 * id back, and wraps them in a container. Errors are logged by both; the first rethrows them and
 * the second returns null.
 */
using belnetor.RENROZO.Chargen.Wareneinsatz;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using Renlarex.OfficeLine.Engine;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Wareneinsatz
{
    public static class WareneinsatzHelper
    {
        public static void FillWareneinsatz(Mandant man, string artikelnummer, int auspraegungId, string charge, bool wareneinsatzIn, ref int jobId, bool mitPpsRueck, int maxAnzahlRueckmeldungen, bool mitPaletten, bool noDetails, int maxEbene, bool inOutKombiniert, bool useFreigabeStatusRueckmeldung)
        {
            try
            {
                // A zero or negative id asks for a new pair. Only the In id of the pair is kept
                // and used for whichever direction is filled.
                if (jobId <= 0)
                {
                    int jobIdOut;
                    WareneinsatzData.GetWareneinsatzJobIdInOut(out jobId, out jobIdOut);
                }

                // Den Wareneinsatz in die Tabelle schreiben
                if (wareneinsatzIn)
                    WareneinsatzData.FillChargenWareneinsatzIn(man, ref jobId, 0, artikelnummer, auspraegungId, charge, mitPpsRueck, maxAnzahlRueckmeldungen, mitPaletten, noDetails, maxEbene, inOutKombiniert, useFreigabeStatusRueckmeldung, false);
                else
                    // Den Wareneinsatz in die Tabelle schreiben
                    WareneinsatzData.FillChargenWareneinsatzOut(man, ref jobId, 0, artikelnummer, auspraegungId, charge, mitPpsRueck, maxAnzahlRueckmeldungen, mitPaletten, noDetails, maxEbene, inOutKombiniert, useFreigabeStatusRueckmeldung, false);
            }
            catch (Exception ex)
            {
                // The exception is logged and then rethrown unchanged, so the caller's transaction
                // handling still sees it.
                TraceLog.LogException(ex);
                throw;
            }
        }

        public static WareneinsatzContainer GetWareneinsatzContainer(Mandant man, string artikelnummer, int auspraegungId, string charge, int jobIdIn, int jobIdOut)
        {
            try
            {
                // The container records the job ids as passed in. The fill calls below take them
                // by ref, and the lists are read with the values those calls leave behind.
                var container = new WareneinsatzContainer
                    {
                        Artikelnummer = artikelnummer,
                        AuspraegungId = auspraegungId,
                        Charge = charge,
                        JobIdIn = jobIdIn,
                        JobIdOut = jobIdOut
                    };

                // Both directions use fixed options: with PPS feedback, up to 1000 feedbacks, with
                // pallets, without details, at most 5 levels, not combined, and with
                // release-status feedback.
                WareneinsatzData.FillChargenWareneinsatzIn(man, ref jobIdIn, 0, artikelnummer, auspraegungId, charge, true, 1000, true, true, 5, false, true, false);
                WareneinsatzData.FillChargenWareneinsatzOut(man, ref jobIdOut, 0, artikelnummer, auspraegungId, charge, true, 1000, true, true, 5, false, true, false);

                var wareneinsatzIn = WareneinsatzData.GetList(man, jobIdIn);
                // Each row is copied into the entity item type through its constructor before it
                // is added to the container list.
                wareneinsatzIn.ToList().ForEach(p => container.WareneinsatzIn.Add(new Entities.WareneinsatzItem(p)));

                var wareneinsatzOut = WareneinsatzData.GetList(man, jobIdOut);
                wareneinsatzOut.ToList().ForEach(p => container.WareneinsatzOut.Add(new Entities.WareneinsatzItem(p)));

                return container;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Unlike FillWareneinsatz, a failure here is swallowed after logging, so callers
                // must handle a null container.
                return null;
            }
        }
    }
}
