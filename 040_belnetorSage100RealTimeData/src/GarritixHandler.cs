/*
 * Handles GARRITIX callbacks for stock bookings. Entry looks at the context's list id and passes
 * the typed context to one of two private handlers. Before a booking is saved,
 * LagerbuchungProxyBeforeSave stores the booking's batches (Chargen) through ChargeData, using the
 * mandant's main connection and transaction. When the booking assistant sets a batch,
 * LagerbuchungAssistentProxySetCharge loads that batch from ChargeData and copies its expiry date
 * and long text into the position. The long text is never left blank; a "." is written in its
 * place.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.DataServices;
using belnetor.Shared.Data;
using Dapper;
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.Shared.RealTimeData.Common;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.RealTimeData
{
    /// <summary>
    /// GARRITIX callback for stock bookings; dispatches by list id.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Every path returns true, even when an exception was thrown, so a failure is only logged
        /// and the caller is not told of it. A list id with no case does nothing.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            try
            {
                switch (context.ListId)
                {
                    case GarritixDefinitionManager.GarritixListId.AbLagerbuchungLagerassistent:
                        {
                            // The `as` cast gives null if the context is of a different type. The
                            // member access on the next line then throws, and that exception is
                            // caught and logged below.
                            var garritixContextLagerbuchungAssistentProxySetCharge = context as GarritixContextLagerbuchungAssistentProxySetCharge;
                            LagerbuchungAssistentProxySetCharge(garritixContextLagerbuchungAssistentProxySetCharge.Mandant, garritixContextLagerbuchungAssistentProxySetCharge.LagerassistentHandler.ArtikelData, garritixContextLagerbuchungAssistentProxySetCharge.ChargenPosition);
                            break;
                        }

                    case GarritixDefinitionManager.GarritixListId.AbLagerbewegung:
                        {
                            var contextLagerbuchungProxyBeforeSave = context as GarritixContextLagerbuchungProxyBeforeSave;
                            LagerbuchungProxyBeforeSave(contextLagerbuchungProxyBeforeSave.Mandant, contextLagerbuchungProxyBeforeSave.Lagerplatzbuchung);
                            break;
                        }
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                return true;
            }

            return true;
        }

        #region Lagerbewegung

        private static void LagerbuchungProxyBeforeSave(Renlarex.OfficeLine.Engine.Mandant mandant, LagerplatzBuchung lagerplatzbuchung)
        {
            // Nothing is done for articles that don't need batches, or when the transfer has no
            // batch entries (null or empty).
            if (!lagerplatzbuchung.ChargenPflichtigkeit
                || lagerplatzbuchung.DataServiceLagerplatzbuchungTransfer.ChargenEintragTransferCollection == null
                || !lagerplatzbuchung.DataServiceLagerplatzbuchungTransfer.ChargenEintragTransferCollection.Any())
                return;

            var chargen = new List<ChargeItem>();
            foreach (var charge in lagerplatzbuchung.DataServiceLagerplatzbuchungTransfer.ChargenEintragTransferCollection)
            {
                // Blank or whitespace long texts are stored as ".".
                chargen.Add(new ChargeItem
                {
                    Mandant = mandant.Id,
                    Artikel = lagerplatzbuchung.Artikelnummer,
                    AuspraegungId = lagerplatzbuchung.AuspraegungsHandle,
                    Charge = charge.Charge,
                    Verfallsdatum = charge.Verfallsdatum,
                    Langtext = !string.IsNullOrWhiteSpace(charge.Langtext) ? charge.Langtext : "."
                });

                // Uses the mandant's main device connection and transaction, so the insert runs on
                // the same connection as the rest of the booking work.
                ChargeData.InsertIfNotExists(mandant.MainDevice.RealConnection(),
                    mandant.MainDevice.RealTransaction(), chargen);
            }

        }

        /// <summary>
        /// Looks up the batch by mandant, article number, variant id and batch number. If it is
        /// found, its expiry date and long text replace the ones in the position.
        /// </summary>
        private static void LagerbuchungAssistentProxySetCharge(Mandant mandant, Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.ArtikelData artikelData, ChargenPosition chargenPosition)
        {
            var charge = ChargeData.GetCharge(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(),
                mandant.Id, artikelData.Artikelnummer, artikelData.AuspraegungId, chargenPosition.Charge);

            if (charge != null)
            {
                // The position keeps its own expiry date when the stored batch has none.
                if (charge.Verfallsdatum.HasValue)
                    chargenPosition.Verfallsdatum = charge.Verfallsdatum.GetValueOrDefault();

                chargenPosition.Langtext = charge.Langtext;
            }

            // Applies whether or not a batch was found, including when the stored batch's long
            // text is blank.
            if (string.IsNullOrWhiteSpace(chargenPosition.Langtext))
                chargenPosition.Langtext = ".";
        }
        #endregion
    }
}
