/*
 * Supplies additional-cost data to print add-in tables for sales (VK) and purchase (EK) document
 * prints, selected by the hook's list name. The call goes on only if the parameter bag has a VK or
 * EK print database. The list name, compared case-insensitively, then picks that database, the
 * print index and the "PrintVKBeleg" or "PrintEKBeleg" document object. ZusatzkostenPrintAddIn
 * checks the print mode to decide whether the add-in takes part at all. Header lists create the
 * cost tables and clear old rows. Footer lists load the document's costs and write them under the
 * print index. Position lists do nothing more. Errors are handled as in the other print hook:
 * logged, then added to "Errors" or rethrown.
 */
using System;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Print
{
    using belnetor.Sage100.Wawi.Zusatzkosten.Helper;

    public class GarritixHandlerPrintAddIn : Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback
    {
        public bool Entry(Renlarex.OfficeLine.Shared.Customizing.IGarritixContext context)
        {
            // This hard cast sits outside the try, so a context of another type throws here
            // without being logged or added to "Errors".
            Renlarex.OfficeLine.Engine.GarritixContextEngine cntxEngine = (Renlarex.OfficeLine.Engine.GarritixContextEngine)context;
            try
            {
                int printIndex = 0;

                Renlarex.OfficeLine.Engine.GarritixContextEngine cntxEngineLoc = (Renlarex.OfficeLine.Engine.GarritixContextEngine)context;

                // Without either print database the hook has nothing to write into, so it returns
                // false at once.
                if (!cntxEngineLoc.ParameterBag.ExistParameter("PrintEKDataBase") && !cntxEngineLoc.ParameterBag.ExistParameter("PrintVKDataBase"))
                {
                    return false;
                }

                string belegType;
                DAO.Database printDb;

                // GarritixDefinition der VK - Druck ausgelesen
                if (object.Equals(context.Listname.ToUpper(), "PrintVKFusstext".ToUpper()) || object.Equals(context.Listname.ToUpper(), "PrintVKBelegKopf".ToUpper())
                    || object.Equals(context.Listname.ToUpper(), "PrintVKArtikelpos".ToUpper()))
                {
                    belegType = "VK";
                    printDb = (DAO.Database)cntxEngineLoc.ParameterBag.ObjectValues["PrintVKDataBase"];
                    printIndex = cntxEngineLoc.ParameterBag.IntegerValues["PrintVKIndex"];
                }
                else if (object.Equals(context.Listname.ToUpper(), "PrintEKFusstext".ToUpper()) || object.Equals(context.Listname.ToUpper(), "PrintEKBelegKopf".ToUpper())
                    || object.Equals(context.Listname.ToUpper(), "PrintEKArtikelpos".ToUpper()) || object.Equals(context.Listname.ToUpper(), "PrintEKArtikelposition".ToUpper()))
                {
                    belegType = "EK";
                    printDb = (DAO.Database)cntxEngineLoc.ParameterBag.ObjectValues["PrintEKDataBase"];
                    printIndex = cntxEngineLoc.ParameterBag.IntegerValues["PrintEKIndex"];
                }
                else
                {
                    return false;
                }
                // Serienbriefdruck kommt (Kopf) 1 zurück --> Workaround
                if (printIndex > 0) printIndex--;

                PrintAddin.ZusatzkostenPrintAddIn zkPrintAddIn = new global::belnetor.Sage100.Wawi.Zusatzkosten.Print.PrintAddin.ZusatzkostenPrintAddIn(cntxEngineLoc.Mandant, printDb);
                // The key is built from belegType, giving "PrintVKBeleg" or "PrintEKBeleg".
                // GetRealObject turns the interop wrapper into the engine's Beleg.
                Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg aBeleg = (Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg)cntxEngineLoc.ParameterBag.ObjectValues["Print" + belegType + "Beleg"];
                Renlarex.OfficeLine.Wawi.BelegEngine.Beleg aktuellerBeleg = aBeleg.GetRealObject();

                // If the configured print mode excludes the add-in for this document, true is
                // returned so printing goes on without cost data.
                if (!zkPrintAddIn.PrintByPrintAddIn(cntxEngineLoc.Mandant, aktuellerBeleg))
                {
                    return true;
                }

                // Position lists need no extra work once the mode check has passed.
                if (object.Equals(context.Listname.ToUpper(), "PrintVKArtikelpos".ToUpper()) || object.Equals(context.Listname.ToUpper(), "PrintVKArtikelposition".ToUpper())
                    || object.Equals(context.Listname.ToUpper(), "PrintEKArtikelpos".ToUpper()) || object.Equals(context.Listname.ToUpper(), "PrintEKArtikelposition".ToUpper()))
                {
                    return true;
                }

                // At the footer, the document's costs are loaded and written under printIndex. Any
                // failure is logged and printing continues.
                if (object.Equals(context.Listname.ToUpper(), "PrintEKFusstext".ToUpper()) || object.Equals(context.Listname.ToUpper(), "PrintVKFusstext".ToUpper()))
                {
                    try
                    {
                        ZusatzkostenManager zkManager = BasicFunctions.GetZusatzkostenManager(cntxEngineLoc.Mandant, aktuellerBeleg);
                        Entities.ZusatzkostenCollection zkCollection = zkManager.GetBelegZusatzkosten(cntxEngineLoc.Mandant, aktuellerBeleg);
                        PrintAddin.ZusatzkostenPrintHelper.PrintPrepareBeleg(cntxEngineLoc.Mandant, zkCollection, aktuellerBeleg, zkPrintAddIn, printIndex);
                    } catch (Exception zkEx) { Sage100.Integration.Logging.TraceLog.LogException(zkEx); }

                    return true;
                }
                else if (object.Equals(context.Listname.ToUpper(), "PrintVKBelegKopf".ToUpper()) || object.Equals(context.Listname.ToUpper(), "PrintEKBelegKopf".ToUpper()))
                {
                    try
                    {
                        // Header step: the cost tables are created first, then any rows left for
                        // this connection are deleted. A failure in either call is ignored without
                        // logging.
                        PrintAddin.ZusatzkostenPrintHelper.PrintCreateZusatzkostenTables(cntxEngineLoc.Mandant, zkPrintAddIn);
                        zkPrintAddIn.ClearAllPrintTableData();
                    } catch { }

                    return true;
                }
                zkPrintAddIn.Dispose();

                return true;
            }
            catch (Exception ex)
            {
                Renlarex.OfficeLine.Shared.ApplicationStateInfo errorState;
                string printAddInTitle = GetApplicationTitle;
                System.Diagnostics.Debug.Print(" " + printAddInTitle + " GARRITIX-Handler '" + context.ListId.ToString() + "' beendet (catch Exception).");
                Sage100.Integration.Logging.TraceLog.LogException(ex);

                // Unlike the other handler there is no null check on cntxEngine, because the hard
                // cast above has already ensured it is not null.
                if (cntxEngine.ParameterBag.ExistParameter("Errors"))
                {
                    errorState = (Renlarex.OfficeLine.Shared.ApplicationStateInfo)cntxEngine.ParameterBag.ObjectValues["Errors"];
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
                string printAddInTitle = GetApplicationTitle;
                if (context.ListId == Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId.None)
                    System.Diagnostics.Debug.Print(" " + printAddInTitle + " GARRITIX-Handler '" + context.Listname + "' beendet.");
                else
                    System.Diagnostics.Debug.Print(" " + printAddInTitle + " GARRITIX-Handler '" + context.ListId.ToString() + "' beendet.");
            }

            return false;
        }

        /// <summary>
        /// Same lookup as in the other handler: the executing assembly's title attribute, or
        /// "Unknown Title" if none is set.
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
