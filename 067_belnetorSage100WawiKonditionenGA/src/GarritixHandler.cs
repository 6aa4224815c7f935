/*
 * Routes each GARRITIX event to the conditions logic by its ListId. The cases cover the accounting
 * transfer, document save, insert and transform, position copy, change and delete, and proxy
 * container mapping. Every case reads Mandant and the document or position from its own context
 * type and calls a static method of KonditionenPelriroHandler, KonditionenVKData,
 * KonditionenManager or GarritixProxyHandler. Only the four proxy container cases return their
 * helper's result; every other path returns true, and any exception is logged and then rethrown.
 */
using System;
using Renlarex.OfficeLine.Shared.Customizing;
using belnetor.Sage100.Wawi.Konditionen.Data;
using Renlarex.OfficeLine.Entities;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Shared.Core;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Wawi.Services;
using Renlarex.OfficeLine.Shared.Services.Datenbelegproxy;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Shared.Services.Datenbelegproxy.Flexbuch;
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;

namespace belnetor.Sage100.Wawi.Konditionen.GARRITIX
{
    /// <summary>
    /// Single entry point for all GARRITIX events this module registers; each case casts the context to
    /// the type that event supplies, so a case mapped to the wrong context type throws
    /// InvalidCastException.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Returns true for every ListId it handles itself and for any ListId no case lists. Only
        /// the container mapping cases can return false, and only when their helper does.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            try
            {
                // Each case sits in its own braces so that every branch can declare a local named
                // con with a different context type.
                switch (context.ListId)
                {
                    case GarritixDefinitionManager.GarritixListId.BeforePelriroUebergabe:
                        {
                            // Conditions are handed to accounting before the standard transfer;
                            // the matching cleanup by transaction number runs in
                            // AfterPelriroUebergabe.
                            var con = (GarritixContextBeforePelriroUebergabe)context;
                            KondPelriroHandler.UebergabePelriroKonditionen(con.Mandant, con.Beleg);
                        }
                        break;
                    // The context for this event carries a transaction number (Tan) rather than a
                    // document. Cleanup is keyed on that number, not on the Beleg passed in the
                    // before event.
                    case GarritixDefinitionManager.GarritixListId.AfterPelriroUebergabe:
                        {
                            var con = (GarritixContextTransaktionTanStateAttribAdresse)context;
                            KondPelriroHandler.DeletePelriroBuchungenTan(con.Mandant, con.Tan);
                        }
                        break;
                    // Runs on both insert and update, so SetKunde must give the same result when
                    // it is called again for the same document.
                    case GarritixDefinitionManager.GarritixListId.BelegAfterInsertOrUpdate:
                        {
                            var con = (GarritixContextBeleg)context;
                            KonditionenVKData.SetKunde(con.Mandant, con.Beleg);
                        }
                        break;
                    // Conditions are computed on every save, not only when a position changes.
                    case GarritixDefinitionManager.GarritixListId.BelegBeforeSave:
                        {
                            var con = (GarritixContextBeleg)context;
                            // The manager comes from the document itself, so the conditions are
                            // taken from that Beleg's own data.
                            var man = KonditionenManager.FromBeleg(con.Mandant, con.Beleg);
                            man.CalculateBelegKonditionen(con.Mandant, con.Beleg, false);
                            // The document-level calculation runs after the condition calculation
                            // on the same Beleg, so it works on the values the previous line has
                            // just set.
                            KonditionenManager.CalculateBeleg(con.Mandant, con.Beleg);
                        }
                        break;
                    // Only fires on insert, while BelegAfterInsertOrUpdate also fires on update.
                    // Insert is therefore reached only for documents that are new.
                    case GarritixDefinitionManager.GarritixListId.BelegAfterInsert:
                        {
                            var con = (GarritixContextBeleg)context;
                            KonditionenVKData.Insert(con.Mandant, con.Beleg);
                        }
                        break;
                    case GarritixDefinitionManager.GarritixListId.BelegAfterTransform:
                        {
                            var con = (GarritixContextBelegTransform)context;
                            // The source document's handle is passed so that conditions can be
                            // taken over from the document this one was transformed from.
                            KonditionenManager.InitKonditionenFromReferenz(con.Mandant, con.Beleg, con.QuellbelegHandle);
                        }
                        break;
                    case GarritixDefinitionManager.GarritixListId.BelegProxyAfterTransformVorgang:
                        {
                            var con = (GarritixContextBelegProxyAfterTransformVorgang)context;
                            // Passes 0 as the source handle, where BelegAfterTransform passes the
                            // context's QuellbelegHandle. This call therefore has no specific
                            // source document to refer to.
                            KonditionenManager.InitKonditionenFromReferenz(con.Mandant, con.Beleg, 0);
                        }
                        break;
                    case GarritixDefinitionManager.GarritixListId.BelegpositionAfterTransform:
                        {
                            var con = (GarritixContextBelegPosition)context;
                            // This overload takes only the position and no source handle. The
                            // reference is resolved from the position itself.
                            KonditionenManager.InitKonditionenFromReferenz(con.Mandant, con.BelegPosition);
                        }
                        break;
                    case GarritixDefinitionManager.GarritixListId.BelegpositionAfterCopy:
                    // Both copy events share one context type and handler, so conditions move from
                    // PositionFrom to PositionTo the same way for either kind of copy.
                    case GarritixDefinitionManager.GarritixListId.BelegpositionAfterCopy2HBelege:
                        {
                            var con = (GarritixContextBelegPositionCopy)context;
                            KonditionenManager.InitKonditionenFromCopy(con.Mandant, con.PositionFrom, con.PositionTo);
                        }
                        break;
                    case GarritixDefinitionManager.GarritixListId.BelegpositionAfterSetArtikelAnzahl:
                        {
                            var con = (GarritixContextBelegPosition)context;
                            // A change of article or of quantity via the article goes through
                            // HandleSetArtikel, not straight to CalculatePositionKonditionen as
                            // with a plain quantity change.
                            KonditionenManager.HandleSetArtikel(con.Mandant, con.BelegPosition);
                        }
                        break;
                    case GarritixDefinitionManager.GarritixListId.BelegpositionAfterSetMenge:
                        {
                            var con = (GarritixContextBelegPosition)context;
                            KonditionenManager.CalculatePositionKonditionen(con.Mandant, con.BelegPosition);
                        }
                        break;
                    case GarritixDefinitionManager.GarritixListId.BelegpositionAfterDelete:
                        {
                            var con = (GarritixContextBelegPosition)context;
                            // Only the Handle of the deleted position is used, so the stored
                            // condition rows are removed by that key.
                            KonditionenVKData.Delete(con.Mandant, con.BelegPosition.Handle);
                        }
                        break;
                    case GarritixDefinitionManager.GarritixListId.BelegProxyServiceCall:
                        {
                            GarritixProxyHandler.HandleBelegProxyServiceCall(context);
                            // Bei dcmlist 187 muss True zurückgegeben werden, hier hat aber keine Methode einen Rückgabewert 
                            return true;
                        }
                    case GarritixDefinitionManager.GarritixListId.BelegProxyToContainer:
                        {
                            // The helper's boolean is returned unchanged, so a false from the
                            // mapping reaches the caller as it is.
                            return GarritixProxyHandler.BelegToContainer(context);
                        }
                    case GarritixDefinitionManager.GarritixListId.Belegposition_BelegProxyToContainer:
                        {
                            return GarritixProxyHandler.BelegPositionToContainer(context);
                        }
                    case GarritixDefinitionManager.GarritixListId.BelegProxyFromContainer:
                        {
                            return GarritixProxyHandler.ContainerToBeleg(context);
                        }
                    case GarritixDefinitionManager.GarritixListId.Belegposition_BelegProxyFromContainer:
                        {
                            return GarritixProxyHandler.ContainerToBelegPosition(context);
                        }

                }
                // Reached by every void case after its break and by any ListId no case lists.
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // A bare throw keeps the original stack trace, so the caller gets the same
                // exception after it has been logged.
                throw;
            }
        }
    }
}
