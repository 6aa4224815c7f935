/*
 * Runs the cost-printing steps for Sage 100 document-print hook lists. Entry chooses what to do
 * from context.ListId. Direct-invoice footers clear the two cost temp tables. Order-position lists
 * load the document's additional costs and write them. Delivery-note position lists update the
 * tables. Rechnung lists and any other ListId do nothing and return true. Exceptions are logged,
 * and are either added to an "Errors" ApplicationStateInfo from the context's parameter bag,
 * giving false, or rethrown. A debug trace line is printed in the finally block on every exit
 * path.
 */
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Print
{
    public class GarritixHandler : Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback
    {
        public bool Entry(Renlarex.OfficeLine.Shared.Customizing.IGarritixContext context)
        {
            // The `as` cast leaves cntxEngine null for other context types instead of throwing, so
            // the catch block must check it for null before reading ParameterBag.
            Renlarex.OfficeLine.Engine.GarritixContextEngine cntxEngine = context as Renlarex.OfficeLine.Engine.GarritixContextEngine;
            try
            {
                // Each handled case hard-casts the context to GarritixContextBelegdruck. A context
                // of another type throws InvalidCastException, and the catch block below handles
                // it.
                switch (context.ListId)
                {
                    case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.DirektrechnungFusstext:
                    case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.DirektrechnungFusstext2:
                        Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck cntxDirektrechnung = (Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck)context;

                        // Only the engine's PrintByReportEngine check and table clearing are used
                        // here. InitializeTempTables returns early when the report engine is not
                        // in use.
                        belnetor.OfficeLine.Integration.Print.PrintEngineBelegAbf printEngineDirektrechnung = new global::belnetor.OfficeLine.Integration.Print.PrintEngineBelegAbf(cntxDirektrechnung.Mandant, cntxDirektrechnung.InfodruckHandle, cntxDirektrechnung.InfodruckDatumDelete, cntxDirektrechnung.CurrentTableItemIndex, cntxDirektrechnung.IstPrepareInfoDruck, cntxDirektrechnung.UsedSubDataSources, cntxDirektrechnung.Beleg);
                        PrintEngine.PrintHelper.InitializeTempTables(printEngineDirektrechnung);
                        break;
                    case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.AufArtikelposition:
                    case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.AufAuftragPos:
                        Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck cntx = (Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck)context;

                        // The cost rows are built by PrintAbfBelegZusatzkosten, which wraps its
                        // own PrintEngineBelegAbf. The costs come from the manager that
                        // BasicFunctions returns for this client and document.
                        PrintEngine.PrintAbfBelegZusatzkosten printEngineBelegAbfZk = new PrintEngine.PrintAbfBelegZusatzkosten(cntx.Mandant, cntx.InfodruckHandle, cntx.InfodruckDatum, cntx.CurrentTableItemIndex, cntx.IstPrepareInfoDruck, cntx.UsedSubDataSources, cntx.Beleg);
                        Helper.ZusatzkostenManager manager = Helper.BasicFunctions.GetZusatzkostenManager(cntx.Mandant, cntx.Beleg);
                        Entities.ZusatzkostenCollection zk = manager.GetBelegZusatzkosten(cntx.Mandant, cntx.Beleg);

                        printEngineBelegAbfZk.Prepare(zk);
                        break;
                    case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.RechnungArtikelposition:
                    // These lists fall through to return true and change no temp table data.
                    case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.RechnungBelegsammel:
                        break;
                    case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.LsArtikelpos:
                    case Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.LsArtikelposLts:
                        Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck cntxLief = (Renlarex.OfficeLine.Wawi.PrintEngine.GarritixContextBelegdruck)context;

                        // Positions of delivery notes reuse the rows already in the temp tables
                        // and only update them.
                        belnetor.OfficeLine.Integration.Print.PrintEngineBelegAbf printEngineBelegAbf = new global::belnetor.OfficeLine.Integration.Print.PrintEngineBelegAbf(cntxLief.Mandant, cntxLief.InfodruckHandle, cntxLief.InfodruckDatum, cntxLief.CurrentTableItemIndex, cntxLief.IstPrepareInfoDruck, cntxLief.UsedSubDataSources, cntxLief.Beleg);
                        PrintEngine.PrintHelper.UpdateTempTables(printEngineBelegAbf);
                        break;

                }

                // Reached only when no exception escapes the switch. Unlisted ListId values end up
                // here too.
                return true;
            }
            catch (Exception ex)
            {
                string hlpAppTitle = GetApplicationTitle;
                System.Diagnostics.Debug.Print(" " + hlpAppTitle + " GARRITIX-Handler '" + context.ListId.ToString() + "' beendet (catch Exception).");
                Sage100.Integration.Logging.TraceLog.LogException(ex);
                
                // The exception counts as handled only when the parameter bag has "Errors" and it
                // holds a non-null ApplicationStateInfo. In every other case `throw` rethrows it
                // with its original stack trace.
                if (cntxEngine != null && cntxEngine.ParameterBag.ExistParameter("Errors"))
                {
                    Renlarex.OfficeLine.Shared.ApplicationStateInfo errorState = (Renlarex.OfficeLine.Shared.ApplicationStateInfo)cntxEngine.ParameterBag.ObjectValues["Errors"];
                    if (errorState != null)
                        errorState.AppendException(ex);
                    else
                        throw;
                }
                else
                    throw;
            }
            finally
            {
                string hlpAppTitle = GetApplicationTitle;
                // ListId None means the hook was registered by name, so the name is traced instead
                // of the enum value.
                if (context.ListId == Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.None)
                    System.Diagnostics.Debug.Print(" " + hlpAppTitle + " GARRITIX-Handler '" + context.Listname + "' beendet.");
                else
                    System.Diagnostics.Debug.Print(" " + hlpAppTitle + " GARRITIX-Handler '" + context.ListId.ToString() + "' beendet.");
            }

            // Reached only after the catch block has added the exception to the error state, so
            // false tells the caller the hook failed.
            return false;
        }

        /// <summary>
        /// Looks up the executing assembly's AssemblyTitleAttribute on every access. If the
        /// attribute is missing or its Title is null, the text "Unknown Title" is used.
        /// </summary>
        private static string GetApplicationTitle
        {
            get
            {
                string title = null;
                System.Reflection.Assembly asm = System.Reflection.Assembly.GetExecutingAssembly();
                System.Reflection.AssemblyTitleAttribute titleAttr = ((System.Reflection.AssemblyTitleAttribute)(System.Reflection.AssemblyTitleAttribute.GetCustomAttribute(asm, typeof(System.Reflection.AssemblyTitleAttribute), false)));
                if (titleAttr != null)
                    title = titleAttr.Title;
                if (title == null)
                    title = "Unknown Title";
                return title;
            }
        }
    }
}
