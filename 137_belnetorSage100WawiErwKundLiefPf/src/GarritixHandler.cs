/*
 * Routes every Garritix callback by its list id to the matching handling: print triggers, document
 * transformations, automatic text retrieval, pre-save checks and the proxy events for documents
 * and positions. For each group of ids the context is cast to the concrete context type, so a list
 * id that arrives with a different context type throws InvalidCastException, which is logged and
 * rethrown. Save checks, position checks, service calls and container mapping are delegated to
 * GarritixProxyHandler, while text handling goes through TextbausteinFunctions. Ids not listed
 * fall through to a comparison of the list name.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.GARRITIX
{
    /// <summary>
    /// Diese Klasse ist die zentrale Anlaufstelle für Garritix-Aufrufe. 
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Dies ist der Einstiegspunkt für alle Garritix-Aufrufe
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            try
            {
                // Each case group casts the context to the type the host supplies for those list
                // ids; ids not handled here leave the switch and reach the list-name comparison at
                // the end.
                switch (context.ListId)
                {
                    // All four print triggers share one path: only BelegInitialize runs and the
                    // call always reports true, so printing is never blocked from here.
                    case GarritixDefinitionManager.GarritixListId.BelegFormularDrucken: // 8 - Anstoß aus Seite Service-->Simulation-->Formular Drucken aus Datensatz                                
                    case GarritixDefinitionManager.GarritixListId.BelegFormulareDrucken: // 9 - Anstoß aus einer Bearbeitungsseite --> PopUp-Menü-->Drucken-->Direkt drucken                  
                    case GarritixDefinitionManager.GarritixListId.BelegFormulareDruckenOhneDialog://56 - Anstoß aus der Bearbeitung einer Bestellung: Weiteres-->Formular Drucken-->Direktdruck
                    case GarritixDefinitionManager.GarritixListId.BelegFormularDruckenOhneDialog://57 - Anstoß aus der Bearbeitung einer Bestellung: Direkt, wenn eine Druckvorlage definiert ist. Anstoß direkt aus der Bearbeitung einer Bestellung: Weiteres-->Formular Drucken
                        {
                            var garritixContext = (GarritixContextBeleg)context;
                            var mandant = garritixContext.Mandant;

                            BelegInitialize(mandant, garritixContext.Beleg);
                            return true;
                        }
                    // Both transformation ids first run the initialisation and then return the
                    // result of BelegTransform, which may set header and footer texts on the
                    // target document.
                    case GarritixDefinitionManager.GarritixListId.BelegTransform:
                    case GarritixDefinitionManager.GarritixListId.BelegManuelleTransformation:
                        {
                            var garritixContext = (GarritixContextBelegTransform)context;
                            var mandant = garritixContext.Mandant;

                            BelegInitialize(mandant, garritixContext.Beleg);

                            return BelegTransform(garritixContext);
                        }
                    // Both text-retrieval ids are handled identically, including the one raised
                    // when texts already exist; BelegInitAutoTexte makes no distinction between
                    // them.
                    case GarritixDefinitionManager.GarritixListId.BelegErfassungstexteAutomatischVonStammdatenHolen:
                    case GarritixDefinitionManager.GarritixListId.BelegErfassungstexteAutomatischVonStammdatenHolenObwohlBereitsVorhanden:
                        {
                            var garritixContext = (GarritixContextBeleg)context;
                            return BelegInitAutoTexte(garritixContext);
                        }
                    // Before-save and booking-date changes run the same account-article check as
                    // the proxy save; the Beleg is cast because this context exposes a more
                    // general type.
                    case GarritixDefinitionManager.GarritixListId.BelegVorDemSpeichern:
                    case GarritixDefinitionManager.GarritixListId.AenderungVonBuchungsdatum:
                        {
                            var garritixContext = (GarritixContextBelegBeforeSave)context;

                            if (GarritixProxyHandler.BelegProxyBeforeSave(garritixContext.Mandant, (Beleg)garritixContext.Beleg) == false)
                            {
                                // DoNotSave tells the host to skip saving; the error text added by
                                // the check stays on the document's Errors and is not copied to a
                                // context error list here.
                                garritixContext.DoNotSave = true;
                                return false;
                            }

                            return true;
                        }
                    case GarritixDefinitionManager.GarritixListId.BelegProxyBeforeSave:
                    case GarritixDefinitionManager.GarritixListId.BelegProxyBeforeSaveUndClose:
                        {
                            // Proxy saves report failure differently: Cancel is set and the
                            // document's errors are copied into the context's Errors.
                            var garritixContext = (GarritixContextBelegProxyBeforeSave)context;

                            if (GarritixProxyHandler.BelegProxyBeforeSave(garritixContext.Mandant, garritixContext.Beleg) == false)
                            {
                                garritixContext.Cancel = true;
                                if (garritixContext.Beleg.Errors.Any()) garritixContext.Beleg.Errors.CopyTo(garritixContext.Errors);
                            }
                            // The result depends on the context's Errors, not directly on the
                            // check: a failed check yields false through the copied error, and
                            // entries already present in Errors also yield false even when the
                            // check passed.
                            return !garritixContext.Errors.Any();
                        }
                    // Normal and CheckOnly ids go to the same handler, which reports problems only
                    // through the context's Errors, so Entry returns true whatever the check
                    // found.
                    case GarritixDefinitionManager.GarritixListId.BelegPositionProxyAddArtikelposition:
                    case GarritixDefinitionManager.GarritixListId.BelegPositionProxyAddArtikelpositionCheckOnly:
                        {
                            GarritixProxyHandler.HandleBelegPositionProxyAddArtikelposition(context);
                            return true;
                        }
                    case GarritixDefinitionManager.GarritixListId.BelegPositionProxyChangeArtikelposition:
                    case GarritixDefinitionManager.GarritixListId.BelegPositionProxyChangeArtikelpositionCheckOnly:
                        {
                            GarritixProxyHandler.HandleBelegPositionProxyChangeArtikelposition(context);
                            return true;
                        }
                    case GarritixDefinitionManager.GarritixListId.BelegProxyServiceCall:
                    case GarritixDefinitionManager.GarritixListId.BelegProxyServiceCallCheckOnly:
                        {
                            GarritixProxyHandler.HandleBelegProxyServiceCall(context);
                            return true;
                        }
                    // The four container cases map fields between document or position and the
                    // proxy data container; BelegToDataContainer pairs with DataContainerToBeleg
                    // and BelegPositionToDataContainer with DataContainerToBelegPosition, each
                    // pair using the same field names.
                    case GarritixDefinitionManager.GarritixListId.BelegToDataContainer:
                    case GarritixDefinitionManager.GarritixListId.BelegToDataContainerCheckOnly:
                        {
                            return GarritixProxyHandler.BelegToContainer(context);
                        }
                    case GarritixDefinitionManager.GarritixListId.BelegPositionToDataContainer:
                        {
                            return GarritixProxyHandler.BelegPositionToContainer(context);
                        }
                    case GarritixDefinitionManager.GarritixListId.DataContainerToBeleg:
                    case GarritixDefinitionManager.GarritixListId.DataContainerToBelegCheckOnly:
                        {
                            return GarritixProxyHandler.ContainerToBeleg(context);
                        }
                    case GarritixDefinitionManager.GarritixListId.DataContainerToBelegPosition:
                        {
                            return GarritixProxyHandler.ContainerToBelegPosition(context);
                        }
                }

                // Fallback for unhandled list ids: true only when the upper-cased list name equals
                // "AA" upper-cased, so the comparison ignores letter case; any other name gives
                // false.
                return context.Listname.ToUpper().Equals("AA".ToUpper());
            }
            catch (Exception ex)
            {
                // Exceptions are logged and rethrown with throw; so the original stack trace
                // reaches the host.
                TraceLog.LogException(ex);
                throw;
            }
        }

        private bool BelegTransform(GarritixContextBelegTransform garritixContext)
        {
            var mandant = garritixContext.Mandant;
            var beleg = garritixContext.Beleg;

            try
            {
                // With a source handle of 0 the method returns true without touching any texts.
                if (garritixContext.QuellbelegHandle == 0) return true;
                
                // The user-wide setting for header and footer texts is cast to the dialog result
                // enum, which decides how TextbausteinFunctions applies the texts.
                Konstanten.TextBausteinAuswahldialogResults textBausteinDialog = (Konstanten.TextBausteinAuswahldialogResults)mandant.PropertyManager.PropertiesAllUsers.VorgangsbearbeitungKopfFusstexte;
                // The source OhneAuswahldialog applies that setting without showing a selection
                // dialog during the transformation.
                belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper.TextbausteinFunctions.SetKopfUndFusstext(mandant, beleg, textBausteinDialog, Konstanten.TextBausteinQuellen.OhneAuswahldialog);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        private void BelegInitialize(Mandant man, Beleg beleg)
        {
            try
            {
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        private bool BelegInitAutoTexte(GarritixContextBeleg garritixContext)
        {
            try
            {
                // Account text modules are added with the article master as text source; any
                // failure is logged and rethrown, so this method never returns false.
                belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper.TextbausteinFunctions.AddBelegTextbausteineKto(garritixContext.Mandant, garritixContext.Beleg, Konstanten.TextBausteinQuellen.Artikelstamm);
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
