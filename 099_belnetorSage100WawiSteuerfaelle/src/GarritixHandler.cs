/*
 * Handles document events raised through the host's Garritix callback. Entry switches on the list
 * id, casts the context to the matching type and hands it to one private handler, whose boolean
 * result becomes the callback's answer. The tax-case handlers stop early when the document carries
 * the user flag USER_IstSteuercodeByOL. Otherwise they pass the document's header fields to
 * SteuercodeHelper, which recalculates tax codes for the header and the positions. Print events
 * add extra information through PrintHelperBeleg. The short flag AbaErwSteuerfaelleUseAbgangsort
 * moves between a document and the proxy data containers as -1 or 0, and is set to -1 after the
 * VK2EK transform.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.PrintEngine;
using Renlarex.OfficeLine.Wawi.Services;
using belnetor.Sage100.Wawi.Steuerfaelle.Helpers;

namespace belnetor.Sage100.Wawi.Steuerfaelle
{
    /// <summary>
    /// Single callback entry for all registered GARRITIX events; it dispatches on the list id and
    /// returns false to veto the operation.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Shared by every tax-case handler of this instance. Each handler copies its entries into
        /// the document's Errors and returns false when any exist. Nothing in this class adds to it
        /// or clears it, so its content lasts as long as the handler instance.
        /// </summary>
        private ApplicationStateInfo errors = new ApplicationStateInfo();

        public bool Entry(IGarritixContext context)
        {
            try
            {
                // Most cases pair a normal event with its PKorr variant, and both go to the same
                // handler. A list id that no case names leaves the switch and reaches return true,
                // so the operation goes ahead.
                switch (context.ListId)
                {
                    // ************************************* Beleg SetKonto_Ausführen nach *****************************************
                    case GarritixDefinitionManager.GarritixListId.BelegSetKontoPost:
                    case GarritixDefinitionManager.GarritixListId.BelegSetKontoPostPKorr: // vor Verarbeitung
                        // The as cast gives null when the context is of another type. The handler
                        // would then throw a NullReferenceException on its first member access,
                        // and that exception leaves Entry.
                        var ctxBSetKonto = context as GarritixContextBeleg;
                        return BelegSetKonto(ctxBSetKonto);

                    // *************************************** Vor Prüfung bzw. vor Speichern des Belegs ***************************
                    case GarritixDefinitionManager.GarritixListId.BelegSpeichernVor:
                    case GarritixDefinitionManager.GarritixListId.BelegPruefenVor: // vor Prüfung
                        var ctxBBSave = context as GarritixContextBelegBeforeSave;
                        return BelegBeforeSave(ctxBBSave);

                    // ************************************* nach Belegtransformation **********************************************
                    case GarritixDefinitionManager.GarritixListId.BelegTransformNach:
                    case GarritixDefinitionManager.GarritixListId.BelegTransformNachPKorr:
                        var ctxBTransform = context as GarritixContextBelegTransform;
                        return BelegTransform(ctxBTransform);

                    case GarritixDefinitionManager.GarritixListId.BelegProxyNachVkTransform:
                    case GarritixDefinitionManager.GarritixListId.BelegProxyNachVkTransformPKorr:
                        var ctxBPATransformVK = context as GarritixContextBelegProxyAfterTransform;
                        return BelegProxyAfterTransform(ctxBPATransformVK);

                    // ************************************* Beleg SetArtikel_Ausführen nach ***************************************
                    case GarritixDefinitionManager.GarritixListId.BelegPositionSetArtikelPost:
                    case GarritixDefinitionManager.GarritixListId.BelegPositionSetArtikelPostPKorr:
                        var ctxBPSetArtikel = context as GarritixContextBelegPosition;
                        return BelegPositionSetArtikel(ctxBPSetArtikel);

                    // ************************************** Vor bzw. nach Belegdruck *********************************************
                    // Belegkopfbereich ausgeben (nur bei Anwendungsdefinition)
                    case GarritixDefinitionManager.GarritixListId.BelegdruckPositionKopf:
                    case GarritixDefinitionManager.GarritixListId.BelegdruckSummenfooter:
                        var ctxPrintBelegKopf = context as GarritixContextBelegdruck;
                        // Printing never vetoes. After the extra information is added, the switch
                        // breaks and Entry returns true.
                        PrintBelegKopf(ctxPrintBelegKopf);
                        break;

                    //VK-Transform
                    case GarritixDefinitionManager.GarritixListId.VKAuftrag2EK:
                        var ctxVK2EKTransform = context as Renlarex.OfficeLine.Wawi.Utilities.GarritixContextAfterVK2EKTransform;
                        return this.AfterVK2EKTransform(ctxVK2EKTransform);

                    case GarritixDefinitionManager.GarritixListId.BelegProxyNachContainer:
                    case GarritixDefinitionManager.GarritixListId.BelegProxyNachContainerPKorr:
                        var ctxBPToContainer = context as GarritixContextBelegProxyContainerToBeleg;
                        return BelegProxyContainerToBeleg(ctxBPToContainer);

                    case GarritixDefinitionManager.GarritixListId.BelegProxyVorContainer:
                    case GarritixDefinitionManager.GarritixListId.BelegProxyVorContainerPKorr:
                        var ctxBProxyToContainer = context as GarritixContextBelegProxyBelegToContainer;
                        return BelegProxyBelegToContainer(ctxBProxyToContainer);
                }

                return true;
            }
            catch (Exception ex)
            {
                // Any exception from a handler goes back to the caller; it is not turned into a
                // false result.
                throw ex;
            }
        }

        #region Handler für KTF-Steuerfälle

        /// <summary>
        /// Runs when an account is set on the document. It recalculates tax codes with IstTransform
        /// false, passing USER_Abgangsort as a string together with Erfassungsart, A0Land, A0Konto,
        /// A2Land, VKRechnungsempfaenger and A1Land.
        /// </summary>
        private bool BelegSetKonto(GarritixContextBeleg ctxBSetKonto)
        {
            // Returns true with no changes when mandant property 40038 converts to true.
            // BelegTransform makes the same check; the proxy, position and before-save handlers do
            // not.
            if (ConversionHelper.ToBoolean(ctxBSetKonto.Mandant.PropertyManager.GetValue(40038)))
                return true;

            // Nichts tun, wenn die Steuercodes vom Anwender per Formular gesetzt wurden.
            if (ConversionHelper.ToBoolean(ctxBSetKonto.Beleg.UserProperties["USER_IstSteuercodeByOL"].Value))
                return true;

            // Steuercodeanpassungen für Kopf und Position (Wareneingang, Eingangsrechnung // Warenausgang, Ausgangsrechnung)
            SteuercodeHelper.PrepareSteuerDetails(ctxBSetKonto.Mandant
                                                , ctxBSetKonto.Beleg
                                                , false // IstTransform
                                                , ConversionHelper.ToString(ctxBSetKonto.Beleg.UserProperties["USER_Abgangsort"].Value) // abgangsort
                                                , ctxBSetKonto.Beleg.Erfassungsart
                                                , ctxBSetKonto.Beleg.A0Land
                                                , ctxBSetKonto.Beleg.A0Konto
                                                , ctxBSetKonto.Beleg.A2Land
                                                , ctxBSetKonto.Beleg.VKRechnungsempfaenger
                                                , ctxBSetKonto.Beleg.A1Land
                                                );

            // The entries are copied first so that the host can show them on the document. The
            // return value is false exactly when the list has entries.
            if (errors.Any())
                errors.CopyTo(ctxBSetKonto.Beleg.Errors);

            return !errors.Any();
        }

        /// <summary>
        /// Runs before the document is saved or checked. Unlike the other tax-case handlers, it
        /// first lets SteuercodeManager apply codes to the document and checks the user flag only
        /// afterwards.
        /// </summary>
        private bool BelegBeforeSave(GarritixContextBelegBeforeSave ctxBBSave)
        {
            // Steuercodes vom Anwender per Formular
            var scm = new SteuercodeManager(ctxBBSave.Mandant);
            // This call comes before the early return, so it runs for every document that reaches
            // this handler, whether the document is flagged or not.
            scm.SetSteuercodes(ctxBBSave.Beleg); //für Koppeln-Werte

            // Nichts tun, wenn die Steuercodes vom Anwender per Formular gesetzt wurden.
            if (ConversionHelper.ToBoolean(ctxBBSave.Beleg.UserProperties["USER_IstSteuercodeByOL"].Value))
                return true;

            // IST_TRANSFORM Steuercodeanpassungen für Kopf und Position (Wareneingang, Eingangsrechnung // Warenausgang, Ausgangsrechnung)
            SteuercodeHelper.PrepareSteuerDetails(ctxBBSave.Mandant
                                            , ctxBBSave.Beleg
                                            , true //IstTransform
                                            , ConversionHelper.ToString(ctxBBSave.Beleg.UserProperties["USER_Abgangsort"].Value) // abgangsort
                                            , ctxBBSave.Beleg.Erfassungsart
                                            , ctxBBSave.Beleg.A0Land
                                            , ctxBBSave.Beleg.A0Konto
                                            , ctxBBSave.Beleg.A2Land
                                            , ctxBBSave.Beleg.VKRechnungsempfaenger
                                            , ctxBBSave.Beleg.A1Land
                                            );

            if (errors.Any())
                errors.CopyTo(ctxBBSave.Beleg.Errors);

            return !errors.Any();
        }

        /// <summary>
        /// Runs after a document transformation and its PKorr variant. It follows the same steps as
        /// BelegSetKonto, including the 40038 check, but passes IstTransform true.
        /// </summary>
        private bool BelegTransform(GarritixContextBelegTransform ctxBTransform)
        {
            if (ConversionHelper.ToBoolean(ctxBTransform.Mandant.PropertyManager.GetValue(40038)))
                return true;

            // Nichts tun, wenn die Steuercodes vom Anwender per Formular gesetzt wurden.
            if (ConversionHelper.ToBoolean(ctxBTransform.Beleg.UserProperties["USER_IstSteuercodeByOL"].Value))
                return true;

            // Steuercodeanpassungen für Kopf und Position (Wareneingang, Eingangsrechnung // Warenausgang, Ausgangsrechnung) - IST_TRANSFORM
            SteuercodeHelper.PrepareSteuerDetails(ctxBTransform.Mandant
                                            , ctxBTransform.Beleg
                                            , true //IstTransform
                                            , ConversionHelper.ToString(ctxBTransform.Beleg.UserProperties["USER_Abgangsort"].Value) // abgangsort
                                            , ctxBTransform.Beleg.Erfassungsart
                                            , ctxBTransform.Beleg.A0Land
                                            , ctxBTransform.Beleg.A0Konto
                                            , ctxBTransform.Beleg.A2Land
                                            , ctxBTransform.Beleg.VKRechnungsempfaenger
                                            , ctxBTransform.Beleg.A1Land
                                            );

            if (errors.Any())
                errors.CopyTo(ctxBTransform.Beleg.Errors);

            return !errors.Any();
        }

        /// <summary>
        /// Runs on the proxy after a VK transform. It does the same recalculation with IstTransform
        /// true but has no 40038 check, so it runs whatever that mandant property holds.
        /// </summary>
        private bool BelegProxyAfterTransform(GarritixContextBelegProxyAfterTransform ctxBPATransformVK)
        {
            // Nichts tun, wenn die Steuercodes vom Anwender per Formular gesetzt wurden.
            if (ConversionHelper.ToBoolean(ctxBPATransformVK.Beleg.UserProperties["USER_IstSteuercodeByOL"].Value))
                return true;

            // Steuercodeanpassungen für Kopf und Position (Wareneingang, Eingangsrechnung // Warenausgang, Ausgangsrechnung) - IST_TRANSFORM
            SteuercodeHelper.PrepareSteuerDetails(ctxBPATransformVK.Mandant
                                            , ctxBPATransformVK.Beleg
                                            , true //IstTransform
                                            , ConversionHelper.ToString(ctxBPATransformVK.Beleg.UserProperties["USER_Abgangsort"].Value) // abgangsort
                                            , ctxBPATransformVK.Beleg.Erfassungsart
                                            , ctxBPATransformVK.Beleg.A0Land
                                            , ctxBPATransformVK.Beleg.A0Konto
                                            , ctxBPATransformVK.Beleg.A2Land
                                            , ctxBPATransformVK.Beleg.VKRechnungsempfaenger
                                            , ctxBPATransformVK.Beleg.A1Land
                                            );

            if (errors.Any())
                errors.CopyTo(ctxBPATransformVK.Beleg.Errors);

            return !errors.Any();
        }

        /// <summary>
        /// Runs after an article is set on a single position. It updates only that position's tax
        /// code, not the whole document.
        /// </summary>
        private bool BelegPositionSetArtikel(GarritixContextBelegPosition ctxBPSetArtikel)
        {
            // Nichts tun, wenn die Steuercodes vom Anwender per Formular gesetzt wurden.
            if (ConversionHelper.ToBoolean(ctxBPSetArtikel.Beleg.UserProperties["USER_IstSteuercodeByOL"].Value))
                return true;

            // ErmittleLandRechnungsempfaenger works from Erfassungsart, A0Land, A0Konto, A2Land
            // and VKRechnungsempfaenger. ErmittleLieferLand works from Erfassungsart, A0Land and
            // A1Land. Both run as argument expressions, before the update call starts.
            SteuercodeHelper.AktualisiereSteuerCodeInPosition(ctxBPSetArtikel.Mandant
                                                , ctxBPSetArtikel.Beleg.Erfassungsart
                                                , ctxBPSetArtikel.BelegPosition
                                                , SteuercodeHelper.ErmittleLandRechnungsempfaenger(ctxBPSetArtikel.Mandant
                                                                                                 , ctxBPSetArtikel.Beleg.Erfassungsart
                                                                                                 , ctxBPSetArtikel.Beleg.A0Land
                                                                                                 , ctxBPSetArtikel.Beleg.A0Konto
                                                                                                 , ctxBPSetArtikel.Beleg.A2Land
                                                                                                 , ctxBPSetArtikel.Beleg.VKRechnungsempfaenger
                                                                                                 )
                                                //Länderbezeichner des Lieferland ermitteln
                                                , SteuercodeHelper.ErmittleLieferLand(ctxBPSetArtikel.Mandant
                                                                                    , ctxBPSetArtikel.Beleg.Erfassungsart
                                                                                    , ctxBPSetArtikel.Beleg.A0Land
                                                                                    , ctxBPSetArtikel.Beleg.A1Land
                                                                                    )
                                                , ConversionHelper.ToString(ctxBPSetArtikel.Beleg.UserProperties["USER_Abgangsort"].Value) // abgangsort
                                                );

            if (errors.Any())
                errors.CopyTo(ctxBPSetArtikel.Beleg.Errors);

            return !errors.Any();
        }

        #endregion

        #region Handler für Druck

        /// <summary>
        /// Builds a PrintHelperBeleg from the print context's mandant, document, connection id,
        /// info-print flag and handle, and translation flag, then lets it add the extra
        /// information. The same helper serves the position-header event and the totals-footer
        /// event.
        /// </summary>
        private void PrintBelegKopf(GarritixContextBelegdruck ctxPrintBelegKopf)
        {
            var printHelper = new Helpers.PrintHelperBeleg(ctxPrintBelegKopf.Mandant, ctxPrintBelegKopf.Beleg, ctxPrintBelegKopf.ConnectionID, ctxPrintBelegKopf.IstPrepareInfoDruck, ctxPrintBelegKopf.InfodruckHandle, ctxPrintBelegKopf.IstUebersetzung);
            printHelper.AddZusatzinformationen();
        }

        #endregion

        #region VK-Transform

        /// <summary>
        /// Sets the flag on the new document to -1, the value that BelegProxyBelegToContainer
        /// writes out as true.
        /// </summary>
        private bool AfterVK2EKTransform(Renlarex.OfficeLine.Wawi.Utilities.GarritixContextAfterVK2EKTransform context)
        {
            try
            {
                context.Beleg.GarritixProperties.ShortValues["AbaErwSteuerfaelleUseAbgangsort"] = -1;
                return true;
            }
            catch (Exception e)
            {
                // Logs the exception before rethrowing it. Throw without an operand keeps the
                // original stack trace, and the host receives the exception rather than a false
                // result.
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Copies the flag from the proxy container into the document, turning container true into
        /// -1 and false into 0. Afterwards the short value is set in every case.
        /// </summary>
        private bool BelegProxyContainerToBeleg(GarritixContextBelegProxyContainerToBeleg context)
        {
            try
            {
                // A container holding false stores 0, and a container without the field also
                // stores 0. Once the value is in the document, the two cases cannot be told apart.
                if (context.DataContainer.ContainsField("AbaErwSteuerfaelleUseAbgangsort"))
                    context.Beleg.GarritixProperties.ShortValues["AbaErwSteuerfaelleUseAbgangsort"] = context.DataContainer.GetValue<bool>("AbaErwSteuerfaelleUseAbgangsort") ? (short)-1 : (short)0;
                else
                    context.Beleg.GarritixProperties.ShortValues["AbaErwSteuerfaelleUseAbgangsort"] = 0;

                return true;
            }
            catch (Exception e)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Works in the opposite direction to BelegProxyContainerToBeleg, writing true only when
        /// the stored short is exactly -1. For example, a stored 1 goes out as false and comes back
        /// into a document as 0.
        /// </summary>
        private bool BelegProxyBelegToContainer(GarritixContextBelegProxyBelegToContainer context)
        {
            try
            {
                // When the document has no such parameter, false is written and ShortValues is not
                // read at all.
                if (context.Beleg.GarritixProperties.ExistParameter("AbaErwSteuerfaelleUseAbgangsort"))
                    context.DataContainer.Fill("AbaErwSteuerfaelleUseAbgangsort", context.Beleg.GarritixProperties.ShortValues["AbaErwSteuerfaelleUseAbgangsort"] == -1 ? true : false);
                else
                    context.DataContainer.Fill("AbaErwSteuerfaelleUseAbgangsort", false);

                return true;
            }
            catch (Exception e)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(e);
                throw;
            }
        }

        #endregion
    }
}
