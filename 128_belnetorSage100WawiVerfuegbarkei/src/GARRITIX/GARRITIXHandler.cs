/*
 * Routes each callback from the ERP core's event system to a static GarritixProxyHandler method,
 * chosen by the context's ListId. The Beleg, BelegPosition, Container and ContainerPosition ids
 * return that handler's bool result directly. The proxy lifecycle ids call a handler and then
 * report true. Unknown ids return true only for the list name "AA", otherwise false. Any exception
 * is logged and then rethrown to the caller.
 */
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Services;
using System;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.GARRITIX
{
    /// <summary>
    /// Stellt die Schnittstelle zwischen den GARRITIX-Event-Ausführungen des ERP-Kernsystems und der LV-Binärdatei dar.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        #region IGarritixCallback Member

        /// <summary>
        /// Wird aufgerufen, wenn im ERP-Kernsystem ein von der LV verwendetes GARRITIX-Event aufgerufen wird.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            // The try covers the casts and all handler calls, so every failure passes through the
            // logging in the catch.
            try
            {
                switch (context.ListId)
                {
                    case GarritixDefinitionManager.GarritixListId.Beleg:
                        return GarritixProxyHandler.BelegToContainer(context);
                    case GarritixDefinitionManager.GarritixListId.BelegPosition:
                        return GarritixProxyHandler.BelegPositionToContainer(context);

                    case GarritixDefinitionManager.GarritixListId.Container:
                        return GarritixProxyHandler.ContainerToBeleg(context);
                    case GarritixDefinitionManager.GarritixListId.ContainerPosition:
                        return GarritixProxyHandler.ContainerToBelegPosition(context);

                    case GarritixDefinitionManager.GarritixListId.BelegProxyAfterTransform:
						// An explicit cast, so a context of another type throws
						// InvalidCastException, which is then logged and rethrown.
						var context1 = (GarritixContextBelegProxyAfterTransform) context;
                        GarritixProxyHandler.HandleBelegProxyAfterTransform(context1.Mandant, context1.Beleg, context1.Errors);
                        break;
                    // This id and the previous one use the same handler with the same three
                    // values; only the concrete context type differs.
                    case GarritixDefinitionManager.GarritixListId.BelegProxyAfterTransformVorgang:
						var context2 = (GarritixContextBelegProxyAfterTransformVorgang) context;
						GarritixProxyHandler.HandleBelegProxyAfterTransform(context2.Mandant, context2.Beleg, context2.Errors);
	                    break;

					case GarritixDefinitionManager.GarritixListId.BelegProxyAddArtikelposition:
						GarritixProxyHandler.HandleBelegProxyAddArtikelposition(context);
						break;
					case GarritixDefinitionManager.GarritixListId.BelegProxyBeforeSave:
 						GarritixProxyHandler.HandleBelegProxyBeforeSave(context);
						break;
					case GarritixDefinitionManager.GarritixListId.BelegProxyAfterSave:
						GarritixProxyHandler.HandleBelegProxyAfterSave(context);
						break;
					case GarritixDefinitionManager.GarritixListId.BelegProxyServiceCall:
						GarritixProxyHandler.HandleBelegProxyServiceCall(context);
						break;

					default:
                        // Both sides are upper-cased, so "aa" or "Aa" also returns true, while
                        // "AB" returns false.
                        if (context.Listname.ToUpper().Equals("AA".ToUpper()))
                        {
							return true;
                        }
                        return false;
                }
                
                // Only the cases that end with break reach this line, so they report true whatever
                // their handler did.
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // A bare throw keeps the original stack trace after logging.
                throw;
            }
        }
        #endregion
    }
}
