/*
 * Holds the pallet steps shared by the handler classes, each of which reaches the handler through
 * the pallet interface. Initialize decides whether pallets apply and builds the manager. The other
 * methods are called from the handlers' Preparing, PreparePosRefPaletten and Executing overrides
 * and rely on that manager being set. Every method logs any exception and rethrows it.
 */
using static belnetor.OfficeLine.Wawi.RENROZO.Paletten.abaEnumPal;
using belnetor.OfficeLine.Wawi.RENROZO.Paletten;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.GarritixHandler;
using belnetor.Sage100.Wawi.KonsiLager.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System.Linq;
using PalettenManager = belnetor.Sage100.Wawi.RENROZO.Paletten.PalettenManager;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;

namespace belnetor.Sage100.Wawi.KonsiLager.RENROZO.GarritixHandler
{
    public static class KonsiGarritixHandlerPalettenHelper
    {
        /// <summary>
        /// MitPaletten is only ever set to true here, so a true value set before the call stays.
        /// The manager is created only when the value is true, and its WithSplit behavior is then
        /// always switched on.
        /// </summary>
        public static void Initialize(IKonsiGarritixHandlerEnginePaletten garritixHandler, Mandant man, Beleg beleg, ApplicationStateInfo errors, bool silent, bool garritixSupportsCancel)
        {
            try
            {
                if (KonsiLagerAdresseData.IsHandlePaletten(man, beleg))
                    garritixHandler.MitPaletten = true;
                if (garritixHandler.MitPaletten)
                {
                    garritixHandler.PalettenManager = CreatePalettenManager(garritixHandler, man, beleg, silent);
                    if (!garritixHandler.PalettenManager.BehaviorConfig.WithSplit)
                        garritixHandler.PalettenManager.BehaviorConfig.WithSplit = true;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        internal static void PrepareBelegPositionTransform(IKonsiGarritixHandlerEnginePaletten garritixHandler, BelegPosition position)
        {
            try
            {
                // Only positions whose Erfassungsart, cast to int, equals 4100 are handled; all
                // others return unchanged.
                if ((int)position.Erfassungsart != 4100)
                    return;
                // Only an undefined setting on the parent document is replaced with Standard; a
                // setting already chosen is kept.
                if (BasicFunctions.GetPalettenLagerplatzHandling(position.Parent) == PalettenLagerplatzHandlingEnum.Undefiniert)
                {
                    BasicFunctions.SetPalettenLagerplatzHandling(PalettenLagerplatzHandlingEnum.Standard, position.Parent);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        internal static void PreparePosRefPalettenBelegDelete(IKonsiGarritixHandlerEnginePaletten garritixHandler, BelegPosition position, BelegStueckliste stueck, LagerplatzBuchungContainer buchung)
        {
            try
            {
                // Reads the pallet position references stored for the booking; when there are
                // none, the booking is returned unmarked.
                List<PalPosReferenceItem> palPosReferences = PalettenDataLager.GetPalPosReferences(garritixHandler.Mandant, buchung);
                if (!palPosReferences.Any())
                    return;
                // Each reference is taken out of the booking with the booking's source and target
                // place handles, or null where a place is missing.
                palPosReferences.ForEach(palPosRef =>
                    garritixHandler.PalettenManager.ExtractPosReferenceFromLagerbuchung(palPosRef, buchung, buchung.HerkunftsLagerplatz?.PlatzHandle, buchung.ZielLagerplatz?.PlatzHandle));
                // The ignore flag of -1 is set only after at least one reference was extracted.
                buchung.GarritixProperties.ShortValues["belnetorRENROZOIgnoreGARRITIX"] = -1;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Takes the same handler both as its base class and as the pallet interface, which is why
        /// callers pass it twice. It does nothing without bookings. Otherwise it makes sure a stock
        /// job exists, creating one from the document and saving it when LagerJob is null, and runs
        /// the manager's correction bookings under that job.
        /// </summary>
        internal static void ExecutingEkVkBelegDeletePaletten(KonsiGarritixHandlerBase garritixHandler, IKonsiGarritixHandlerEnginePaletten garritixHandlerPaletten)
        {
            try
            {
                if (!garritixHandler.Lagerbuchungen.Any())
                    return;
                if (garritixHandler.LagerJob == null)
                {
                    garritixHandler.LagerJob = KonsiGarritixHandlerBase.GetLagerJob(garritixHandler.Mandant, garritixHandler.Beleg);
                    KonsiGarritixHandlerBase.SaveLagerJob(garritixHandler.LagerJob);
                }
                garritixHandlerPaletten.PalettenManager.LagerJobKorrekturbuchungen = garritixHandler.LagerJob;
                garritixHandlerPaletten.PalettenManager.ExecuteKorrekturLagerbuchungen();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        private static PalettenManager CreatePalettenManager(IKonsiGarritixHandlerEngine garritixHandler, Mandant man, Beleg beleg, bool silent)
        {
            return PalettenDataAbf.GetPalettenManager(man, beleg);
        }
    }
}
