/*
 * Receives the sales document print callbacks and routes five of them to handlers that prepare
 * condition rows for the AbaPrintKonditionen print data source. The init and update callbacks hand
 * a print engine to PrintHelper, which clears or updates the print table data for that source. The
 * document header callback rewrites condition caption text positions. The article and text
 * position callbacks collect a position's conditions through PrintKonditionenBelegAbf and save
 * them. Every handler returns true and builds its own print engine from the context, so no state
 * is kept between callbacks.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Print;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.PrintEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Konditionen.Print.Data;
using belnetor.Sage100.Wawi.Konditionen.Print.Entities;

namespace belnetor.Sage100.Wawi.Konditionen.Print
{
    // ReSharper disable once UnusedType.Global
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Entry point for the sales document print callbacks. Each handled list id casts the
        /// context to GarritixContextBelegdruck, so those ids must only ever arrive with a document
        /// print context, or the cast throws.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            // Any failure is logged and rethrown unchanged, so the caller still sees the
            // exception.
            try
            {
                switch (context.ListId)
                {
                    case GarritixDefinitionManager.GarritixListId.PrintVKInitTables:
                        return HandlePrintVKInitTables((GarritixContextBelegdruck)context);
                    case GarritixDefinitionManager.GarritixListId.PrintVKBelegKopf:
                        return HandlePrintVKBelegKopf((GarritixContextBelegdruck)context);
                    case GarritixDefinitionManager.GarritixListId.PrintVKArtikelpos:
                        return HandlePrintVKArtikelpos((GarritixContextBelegdruck)context);
                    case GarritixDefinitionManager.GarritixListId.PrintVKTextPos:
                        return HandlePrintVKTextPos((GarritixContextBelegdruck)context);
                    case GarritixDefinitionManager.GarritixListId.PrintVKUpdateTables:
                        return HandlePrintVKUpdateTables((GarritixContextBelegdruck)context);
                    // Callbacks this module does not handle are passed over with success.
                    default:
                        return true;
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        private bool HandlePrintVKInitTables(GarritixContextBelegdruck context)
        {
            // Each callback gets a new engine carrying the connection id, info print handle and
            // date, current table item index and prepare flag from the context.
            var printEngine = new belnetor.Sage100.Integration.Print.PrintEngine(context.ConnectionID, context.InfodruckHandle, context.InfodruckDatum, context.CurrentTableItemIndex, context.IstPrepareInfoDruck);

            PrintHelper.InitializeTempTables(context.Mandant, printEngine);
            return true;
        }

        private bool HandlePrintVKBelegKopf(GarritixContextBelegdruck context)
        {
            // Rewrites caption text positions in the document and copies the preceding position's
            // article group onto them, which the text position path reads to look up grouped
            // conditions.
            PrintHelper.Prepare(context.Mandant, context.Beleg);
            return true;
        }

        private bool HandlePrintVKArtikelpos(GarritixContextBelegdruck context)
        {
            var printEngine = new belnetor.Sage100.Integration.Print.PrintEngine(context.ConnectionID, context.InfodruckHandle, context.InfodruckDatum, context.CurrentTableItemIndex, context.IstPrepareInfoDruck);
            var kb = new PrintKonditionenBelegAbf(context.Mandant, context.Beleg, context.Position, printEngine);
            kb.Prepare();
            return true;
        }

        private bool HandlePrintVKTextPos(GarritixContextBelegdruck context)
        {
            var printEngine = new belnetor.Sage100.Integration.Print.PrintEngine(context.ConnectionID, context.InfodruckHandle, context.InfodruckDatum, context.CurrentTableItemIndex, context.IstPrepareInfoDruck);
            var kb = new PrintKonditionenBelegAbf(context.Mandant, context.Beleg, context.Position, printEngine);
            kb.Prepare();
            // After the conditions are saved, this removes the position's generated print text row
            // when the stored long text holds the condition caption.
            kb.UpdatePrintPositionTextLangtexte();

            return true;
        }

        private bool HandlePrintVKUpdateTables(GarritixContextBelegdruck context)
        {
            var printEngine = new belnetor.Sage100.Integration.Print.PrintEngine(context.ConnectionID, context.InfodruckHandle, context.InfodruckDatum, context.CurrentTableItemIndex, context.IstPrepareInfoDruck);

            PrintHelper.UpdateTempTables(context.Mandant, printEngine);
            return true;
        }
    }
}
