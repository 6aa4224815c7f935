/*
 * Copies the consignment bin into sales documents when a document is built by transform and when
 * an article is set on a position. Entry sends each of these two events to its own handler. Each
 * handler builds a KonsiLagerUebernahmeLagerplatzHelper for the document or position, and the
 * helper does work only when its Validate check passes.
 */
using belnetor.Sage100.Wawi.KonsiLager.Helper;
using Renlarex.OfficeLine.Shared.Customizing;
using System;
using Renlarex.OfficeLine.Wawi.Services;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Engine;
using static belnetor.Sage100.Integration.Logging.TraceLog;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.KonsiLager.GARRITIX
{
    /// <summary>
    /// GARRITIX IGarritixCallback - Übernahme des Konsi-Lagerplatzes
    /// 
    /// Die Funktion ist im Rahmen einer GARRITIX realisiert und wird durch einen der folgenden GARRITIX Calls getriggert:
    /// Am Belegkopf:
    ///   VKBelegProxyAfterTransform: beim Übernehmen in einen Beleg.
    /// Am Belegposition:
    ///   VkBelegPositionSetArtikel: beim Zuordnen eines Artikels zur Position
    /// </summary>
    public class GarritixHandlerKonsiLagerUebernahmeLagerplatz : IGarritixCallback
    {
        /// <summary>
        /// Entry always returns true, so this callback never stops the host, and other list ids are
        /// ignored. The direct casts sit outside the handlers' try blocks, so an exception from a
        /// cast reaches the caller.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            switch (context.ListId)
            {
                case GarritixDefinitionManager.GarritixListId.VKBelegProxyAfterTransform:
                    HandleVKBelegProxyAfterTransform((GarritixContextBelegProxyAfterTransform)context);
                    break;

                case GarritixDefinitionManager.GarritixListId.VkBelegPositionSetArtikel:
                    HandleVKBelegPositionSetArtikel((GarritixContextBelegPosition)context);
                    break;
            }

            return true;
        }

        private void HandleVKBelegProxyAfterTransform(GarritixContextBelegProxyAfterTransform context)
        {
            try
            {
                // The helper is built from the document, and Validate decides whether the
                // transform step runs at all.
                KonsiLagerUebernahmeLagerplatzHelper konsiLagerplatz = new KonsiLagerUebernahmeLagerplatzHelper(context.Mandant, context.Beleg);
                if (konsiLagerplatz.Validate())
                    konsiLagerplatz.ExecuteBelegTransform();
            }
            catch (Exception ex)
            {
                // Exceptions are only logged and then swallowed, so a failed transfer still leaves
                // Entry returning true.
                ex.LogException();
            }
        }

        private void HandleVKBelegPositionSetArtikel(GarritixContextBelegPosition context)
        {
            try
            {
                // The position overload of the helper is used here, again gated by Validate.
                KonsiLagerUebernahmeLagerplatzHelper konsiLagerplatz = new KonsiLagerUebernahmeLagerplatzHelper(context.Mandant, context.BelegPosition);
                if (konsiLagerplatz.Validate())
                    konsiLagerplatz.ExecutePositionSetArtikel();
            }
            catch (Exception ex)
            {
                // As above, the exception is logged and not passed on to the host.
                ex.LogException();
            }
        }
    }
}
