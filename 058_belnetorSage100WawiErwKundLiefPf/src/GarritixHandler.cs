/*
 * Routes price callbacks for sales list ids and their EK counterparts. Entry dispatches on the
 * list id, and each sales/EK pair shares one handler. The recalculation handlers build a
 * PreiserfassungManager per call, update the unit price and then the discount on one or more
 * lines, and recalculate the document once. The proxy handlers copy two suppress flags between
 * GARRITIX properties and data containers, at line and at document level. A missing key is written
 * as 0, so both keys exist on the target afterwards. Handlers log and rethrow, and Entry turns any
 * exception into a false result.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.BusinessLogic;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.GARRITIX
{
    /// <summary>
    /// Receives the GARRITIX callbacks for document and line handling in sales (plain list ids) and
    /// purchase (EK list ids) and routes each callback to the matching handler by list id.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        #region method members

        /// <summary>
        /// Each case casts the context to the concrete type its handler expects, so a context whose
        /// runtime type does not match throws InvalidCastException. That exception, like any
        /// exception rethrown by a handler, is caught below and reported to the platform as false.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            TraceLog.LogVerbose("BEGIN GarritixHandler.Entry");

            try
            {
                // Each sales id and its EK id fall through to the same handler, so sales and
                // purchase documents get identical treatment.
                switch (context.ListId)
                {
                    // BELEGPOSITION
                    case GarritixDefinitionManager.GarritixListId.BelegpositionRecalculate:
                    case GarritixDefinitionManager.GarritixListId.BelegpositionRecalculateEK:
                        return HandleBelegPositionRecalculate((GarritixContextBelegPosition)context);
                    case GarritixDefinitionManager.GarritixListId.BelegpositionRefreshArtikelpreis:
                    case GarritixDefinitionManager.GarritixListId.BelegpositionRefreshArtikelpreisEK:
                        return HandleBelegPositionRefreshArtikelpreis((GarritixContextBelegPosition)context);

                    // BELEGPOSITIONPROXY
                    case GarritixDefinitionManager.GarritixListId.BelegpositionProxyAfterChangeArtikelposition:
                    case GarritixDefinitionManager.GarritixListId.BelegpositionProxyAfterChangeArtikelpositionEK:
                        return HandleBelegPositionProxyChangeArtikelposition((GarritixContextBelegPositionProxyChangeArtikelposition)context);
                    case GarritixDefinitionManager.GarritixListId.BelegpositionProxyAfterServiceCallPosPreisneuberechnung:
                    case GarritixDefinitionManager.GarritixListId.BelegpositionProxyAfterServiceCallPosPreisneuberechnungEK:
                        return HandleBelegProxyServiceCall((GarritixContextBelegProxyServiceCall)context);
                    case GarritixDefinitionManager.GarritixListId.BelegpositionProxyBelegPositionToContainerPosition:
                    case GarritixDefinitionManager.GarritixListId.BelegpositionProxyBelegPositionToContainerPositionEK:
                        return HandleBelegPositionProxyBelegPositionToContainerPosition((GarritixContextBelegPositionProxyBelegPositionToContainerPosition)context);
                    case GarritixDefinitionManager.GarritixListId.BelegpositionProxyContainerPositionToBelegPosition:
                    case GarritixDefinitionManager.GarritixListId.BelegpositionProxyContainerPositionToBelegPositionEK:
                        return HandleBelegPositionProxyContainerPositionToBelegPosition((GarritixContextBelegPositionProxyContainerPositionToBelegPosition)context);

                    // BELEGPROXY
                    case GarritixDefinitionManager.GarritixListId.BelegProxyBelegToContainer:
                    case GarritixDefinitionManager.GarritixListId.BelegProxyBelegToContainerEK:
                        return HandleBelegProxyBelegToContainer((GarritixContextBelegProxyBelegToContainer)context);
                    case GarritixDefinitionManager.GarritixListId.BelegProxyContainerToBeleg:
                    case GarritixDefinitionManager.GarritixListId.BelegProxyContainerToBelegEK:
                        return HandleBelegProxyContainerToBeleg((GarritixContextBelegProxyContainerToBeleg)context);
                }
                // List ids with no case here are ignored and acknowledged with true, so this
                // handler never blocks callbacks it does not handle.
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Exceptions are logged and swallowed here, so the caller only sees false and
                // never the exception itself.
                return false;
            }
            finally
            {
                // The finally block writes the END trace on every path: the handler's return
                // value, the unknown-id true and the exception false.
                TraceLog.LogVerbose("END GarritixHandler.Entry");
            }
        }

        #endregion

        #region methods

        #region BELEGPOSITION

        /// <summary>
        /// Recalculates one line's unit price and discount and then the document totals. Both
        /// update calls get false, where the refresh handler passes true.
        /// </summary>
        private static bool HandleBelegPositionRecalculate(GarritixContextBelegPosition context)
        {
            TraceLog.LogVerbose("BEGIN HandleBelegPositionRecalculate");
            try
            {
                // When this all-users setting is -1, nothing is recalculated and the callback
                // still succeeds with true.
                if (context.Mandant.PropertyManager.PropertiesAllUsers.BelegerfassungAltNeu == -1)
                    return true;

                // A fresh manager is built for the line's Mandant on each callback, so no pricing
                // state is kept between calls.
                var preiserfassungMgr = new PreiserfassungManager(context.Mandant);
                // The unit price is updated before the discount, the same order every handler in
                // this class uses.
                preiserfassungMgr.AktualisiereEinzelpreis(context.BelegPosition, false);
                preiserfassungMgr.AktualisiereRabatt(context.BelegPosition, false);
                // The document is recalculated after both line updates, so its totals include the
                // new price and discount.
                context.Beleg.Calculate(false);
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Rethrowing after logging leaves the decision to Entry, which converts the
                // exception into false.
                throw;
            }
            finally
            {
                TraceLog.LogVerbose("END HandleBelegPositionRecalculate");
            }
        }

        /// <summary>
        /// Same sequence as the recalculate handler, but with true for both updates and without the
        /// -1 setting check, so it runs regardless of that setting.
        /// </summary>
        private static bool HandleBelegPositionRefreshArtikelpreis(GarritixContextBelegPosition context)
        {
            TraceLog.LogVerbose("BEGIN HandleBelegPositionRefreshArtikelpreis");
            try
            {
                var preiserfassungMgr = new PreiserfassungManager(context.Mandant);
                // Passing true here is the only difference in the calls compared with
                // HandleBelegPositionRecalculate.
                preiserfassungMgr.AktualisiereEinzelpreis(context.BelegPosition, true);
                preiserfassungMgr.AktualisiereRabatt(context.BelegPosition, true);
                context.Beleg.Calculate(false);
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                TraceLog.LogVerbose("END HandleBelegPositionRefreshArtikelpreis");
            }
        }

        #endregion

        #region BELEGPOSITIONPROXY

        /// <summary>
        /// Reacts to a change of an article line through the proxy. It reads the line from
        /// context.Position rather than BelegPosition.
        /// </summary>
        private static bool HandleBelegPositionProxyChangeArtikelposition(GarritixContextBelegPositionProxyChangeArtikelposition context)
        {
            TraceLog.LogVerbose("BEGIN HandleBelegPositionProxyChangeArtikelposition");
            try
            {
                // Only Artikelwechsel and Artikelaenderung trigger repricing. Every other kind of
                // change returns true without touching the line.
                if (context.Aenderung != Positionsaenderung.Artikelwechsel &&
                    context.Aenderung != Positionsaenderung.Artikelaenderung)
                    return true;

                // Same price-then-discount-then-document sequence as the recalculate handler, with
                // false for both updates.
                var preiserfassungMgr = new PreiserfassungManager(context.Mandant);
                preiserfassungMgr.AktualisiereEinzelpreis(context.Position, false);
                preiserfassungMgr.AktualisiereRabatt(context.Position, false);
                context.Beleg.Calculate(false);
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                TraceLog.LogVerbose("END HandleBelegPositionProxyChangeArtikelposition");
            }
        }

        /// <summary>
        /// Unlike the other handlers, this one has no finally block, so it writes no END trace.
        /// </summary>
        private static bool HandleBelegProxyServiceCall(GarritixContextBelegProxyServiceCall context)
        {
            TraceLog.LogVerbose("BEGIN HandleBelegProxyServiceCall");
            try
            {
                // A null context returns false, which Entry passes straight back to the platform.
                if (context == null)
                    return false;

                // Only these two service call names cause repricing. Any other service call is
                // acknowledged with true and changes nothing.
                if (context.ServiceCall != "abaErwPreisLieferterminUebernehmen" &&
                    context.ServiceCall != "abaErwPreisBelegdatumUebernehmen")
                    return true;

                var preiserfassungMgr = new PreiserfassungManager(context.Mandant);
                // Every line of type Artikel, Dienstleistung or Textait gets its unit price and
                // then its discount updated. Lines of any other type keep their values.
                foreach (var pos in context.Beleg.Positionen.Where(c => c.Positionstyp == Positionstyp.Artikel || c.Positionstyp == Positionstyp.Dienstleistung || c.Positionstyp == Positionstyp.Textait))
                {
                    preiserfassungMgr.AktualisiereEinzelpreis(pos, false);
                    preiserfassungMgr.AktualisiereRabatt(pos, false);
                }
                // The document is calculated once after the loop rather than once per line, so the
                // totals reflect all updated lines together.
                context.Beleg.Calculate(false);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Runs when a line is written into its proxy data container and pairs with
        /// HandleBelegPositionProxyContainerPositionToBelegPosition, which reads the same two keys
        /// back.
        /// </summary>
        private static bool HandleBelegPositionProxyBelegPositionToContainerPosition(GarritixContextBelegPositionProxyBelegPositionToContainerPosition context)
        {
            TraceLog.LogVerbose("BEGIN HandleBelegPositionProxyBelegPositionToContainerPosition");
            try
            {
                if (context == null)
                    return false;

                // The two per-line suppress flags are copied from the line's GARRITIX properties into
                // the data container, so they survive the round trip through the proxy.
                if (context.Position.GARRITIXProperties.ExistParameter("BelnetorNoErwPreiserfassungEinzelpreisRecalc"))
                {
                    // The stored integer is not copied directly. It is converted to bool and back
                    // with ToInt32, so the container receives the integer form of that boolean.
                    bool ekPreisRecalc = Renlarex.Core.Tools.ConversionHelper.ToBoolean(context.Position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"]);
                    context.DataContainerPosition.Fill("BelnetorNoErwPreiserfassungEinzelpreisRecalc", Renlarex.Core.Tools.ConversionHelper.ToInt32(ekPreisRecalc));
                }
                else
                    context.DataContainerPosition.Fill("BelnetorNoErwPreiserfassungEinzelpreisRecalc", 0);

                // The discount flag follows the same pattern. Because a missing property writes 0,
                // the container carries both keys after this handler returns normally.
                if (context.Position.GARRITIXProperties.ExistParameter("BelnetorNoErwPreiserfassungRabattRecalc"))
                {
                    bool rabPreisRecalc = Renlarex.Core.Tools.ConversionHelper.ToBoolean(context.Position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"]);
                    context.DataContainerPosition.Fill("BelnetorNoErwPreiserfassungRabattRecalc", Renlarex.Core.Tools.ConversionHelper.ToInt32(rabPreisRecalc));
                }
                else
                    context.DataContainerPosition.Fill("BelnetorNoErwPreiserfassungRabattRecalc", 0);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                TraceLog.LogVerbose("END HandleBelegPositionProxyBelegPositionToContainerPosition");
            }
        }

        /// <summary>
        /// Reverses the line copy, taking both flags from the proxy data container back into the
        /// line's GARRITIX properties.
        /// </summary>
        private static bool HandleBelegPositionProxyContainerPositionToBelegPosition(GarritixContextBelegPositionProxyContainerPositionToBelegPosition context)
        {
            TraceLog.LogVerbose("BEGIN HandleBelegPositionProxyContainerPositionToBelegPosition");
            try
            {
                if (context == null)
                    return false;

                // Any checks that the key is present before FirstOrDefault reads its value, and
                // the value goes through the same bool round trip as on the way out.
                if (context.DataContainerPosition.FieldEntries.Any(c => c.Key == "BelnetorNoErwPreiserfassungEinzelpreisRecalc"))
                {
                    bool einzelpreisRecalc = Renlarex.Core.Tools.ConversionHelper.ToBoolean(context.DataContainerPosition.FieldEntries.FirstOrDefault(c => c.Key == "BelnetorNoErwPreiserfassungEinzelpreisRecalc").Value);
                    // Writing through the indexer sets the property whether or not it existed
                    // before on the line.
                    context.Position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"] = Renlarex.Core.Tools.ConversionHelper.ToInt32(einzelpreisRecalc);
                }
                else
                    context.Position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"] = 0;

                // When a key is absent, the line property is set to 0 instead of being left
                // unchanged. After this handler the line always has both flags, and a later copy
                // to the container finds them through ExistParameter.
                if (context.DataContainerPosition.FieldEntries.Any(c => c.Key == "BelnetorNoErwPreiserfassungRabattRecalc"))
                {
                    bool rabattRecalc = Renlarex.Core.Tools.ConversionHelper.ToBoolean(context.DataContainerPosition.FieldEntries.FirstOrDefault(c => c.Key == "BelnetorNoErwPreiserfassungRabattRecalc").Value);
                    context.Position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"] = Renlarex.Core.Tools.ConversionHelper.ToInt32(rabattRecalc);
                }
                else
                    context.Position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"] = 0;

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                TraceLog.LogVerbose("END HandleBelegPositionProxyContainerPositionToBelegPosition");
            }
        }

        #endregion

        #region BELEGPROXY

        /// <summary>
        /// Copies the two flags from the document's properties into the document data container.
        /// The key names match the line keys, but they go into the separate DataContainer object,
        /// so document and line values stay apart.
        /// </summary>
        private static bool HandleBelegProxyBelegToContainer(GarritixContextBelegProxyBelegToContainer context)
        {
            TraceLog.LogVerbose("BEGIN HandleBelegProxyBelegToContainer");
            try
            {
                if (context == null)
                    return false;

                // The document-level suppress flags go through the same copy and normalisation as
                // the line flags, using the document's GarritixProperties and the whole-document data
                // container.
                if (context.Beleg.GarritixProperties.ExistParameter("BelnetorNoErwPreiserfassungEinzelpreisRecalc"))
                {
                    // Same bool round trip as at line level: the container gets the ToInt32 form
                    // of the boolean, not the raw stored integer.
                    bool ekPreisRecalc = Renlarex.Core.Tools.ConversionHelper.ToBoolean(context.Beleg.GarritixProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"]);
                    context.DataContainer.Fill("BelnetorNoErwPreiserfassungEinzelpreisRecalc", Renlarex.Core.Tools.ConversionHelper.ToInt32(ekPreisRecalc));
                }
                else
                    context.DataContainer.Fill("BelnetorNoErwPreiserfassungEinzelpreisRecalc", 0);

                // Discount flag. A missing property again writes 0, so both keys are always filled
                // on a normal return.
                if (context.Beleg.GarritixProperties.ExistParameter("BelnetorNoErwPreiserfassungRabattRecalc"))
                {
                    bool rabPreisRecalc = Renlarex.Core.Tools.ConversionHelper.ToBoolean(context.Beleg.GarritixProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"]);
                    context.DataContainer.Fill("BelnetorNoErwPreiserfassungRabattRecalc", Renlarex.Core.Tools.ConversionHelper.ToInt32(rabPreisRecalc));
                }
                else
                    context.DataContainer.Fill("BelnetorNoErwPreiserfassungRabattRecalc", 0);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                TraceLog.LogVerbose("END HandleBelegProxyBelegToContainer");
            }
        }

        /// <summary>
        /// Reverses the document copy and writes both container values back into the document's
        /// GarritixProperties.
        /// </summary>
        private static bool HandleBelegProxyContainerToBeleg(GarritixContextBelegProxyContainerToBeleg context)
        {
            TraceLog.LogVerbose("BEGIN HandleBelegProxyContainerToBeleg");
            try
            {
                if (context == null)
                    return false;

                // An absent key resets the document flag to 0, so a container without these keys
                // clears any earlier value on the document.
                if (context.DataContainer.FieldEntries.Any(c => c.Key == "BelnetorNoErwPreiserfassungEinzelpreisRecalc"))
                {
                    bool einzelpreisRecalc = Renlarex.Core.Tools.ConversionHelper.ToBoolean(context.DataContainer.FieldEntries.FirstOrDefault(c => c.Key == "BelnetorNoErwPreiserfassungEinzelpreisRecalc").Value);
                    context.Beleg.GarritixProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"] = Renlarex.Core.Tools.ConversionHelper.ToInt32(einzelpreisRecalc);
                }
                else
                    context.Beleg.GarritixProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"] = 0;

                // Same read-normalise-write step for the discount flag, with 0 as the fallback
                // when the container lacks the key.
                if (context.DataContainer.FieldEntries.Any(c => c.Key == "BelnetorNoErwPreiserfassungRabattRecalc"))
                {
                    bool rabattRecalc = Renlarex.Core.Tools.ConversionHelper.ToBoolean(context.DataContainer.FieldEntries.FirstOrDefault(c => c.Key == "BelnetorNoErwPreiserfassungRabattRecalc").Value);
                    context.Beleg.GarritixProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"] = Renlarex.Core.Tools.ConversionHelper.ToInt32(rabattRecalc);
                }
                else
                    context.Beleg.GarritixProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"] = 0;

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                TraceLog.LogVerbose("END HandleBelegProxyContainerToBeleg");
            }
        }

        #endregion

        #endregion
    }
}
