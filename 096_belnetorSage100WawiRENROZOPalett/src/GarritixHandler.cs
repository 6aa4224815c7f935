/*
 * Hooks pallet and load-carrier logic into the host's callback points: one entry method switches
 * on the list id, casts the context to the matching type and calls a handler. The document's
 * load-carrier data lives in two paired properties: an object container and its JSON text. Each
 * handler keeps the pair in step. Proxy load, service call and container copy handlers move this
 * pair between the document, its positions and a data container. The two inventory handlers clean
 * up pallet inventory data. Only the inventory takeover check and uncaught exceptions can make the
 * callback report failure.
 */
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Logging;
using Newtonsoft.Json;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Inventur;
using Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.ValidationEngine;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.GARRITIX
{
    /// <summary>
    /// Dispatches Sage 100 GARRITIX callbacks by list id to the pallet and load-carrier handlers. Each
    /// pair of list ids in one case shares a handler, because both deliver the same context type.
    /// Ids with no case fall through and return true.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Returns true for every list id, including ids with no case, unless the inventory
        /// takeover check fails or an exception reaches the outer catch. The document handlers
        /// catch and log their own exceptions, so their errors never turn the result false. The
        /// stock booking cases call GarritixProxyHandler directly without a local try, so their
        /// exceptions do reach the outer catch.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            try
            {
                switch (context.ListId)
                {
                    // This is the only case that can veto: a failed pallet inventory cleanup sets
                    // the context's Cancel flag and returns false before the shared return true is
                    // reached.
                    case GarritixDefinitionManager.GarritixListId._140List:
                        var ctxInvBeforeUebernahme = context as GarritixContextBeforeInventurUebernahme;

                        if (!InventurBeforeUebernahme(ctxInvBeforeUebernahme))
                        {
                            ctxInvBeforeUebernahme.Cancel = true;
                            return false;
                        }
                        break;
                    // The delete handler returns nothing, so a failure here is logged inside it
                    // and the callback still reports success.
                    case GarritixDefinitionManager.GarritixListId._266List:
                        var ctxInvAfterDelete = context as GarritixContextAfterInventurDelete;
                        InventurAfterDelete(ctxInvAfterDelete);
                        break;
                    // Both ids reach the same save handler, which may skip its work depending on a
                    // flag on the document.
                    case GarritixDefinitionManager.GarritixListId._64List:
                    case GarritixDefinitionManager.GarritixListId._16List:
                        var ctxBelegSave = context as GarritixContextBeleg;
                        this.BelegSave(ctxBelegSave);
                        break;
                    // Each proxy pair below is routed to an instance method that first runs the
                    // shared proxy handler where one exists, then adds the load-carrier
                    // properties.
                    case GarritixDefinitionManager.GarritixListId._167List:
                    case GarritixDefinitionManager.GarritixListId._166List:
                        var ctxBProxyAfterLoad = context as GarritixContextBelegProxyAfterLoad;
                        this.BelegProxyAfterLoad(ctxBProxyAfterLoad);
                        break;
                    case GarritixDefinitionManager.GarritixListId._204List:
                    case GarritixDefinitionManager.GarritixListId._205List:
                        var ctxBProxyAfterSave = context as GarritixContextBelegProxyAfterSave;
                        this.BelegProxyAfterSave(ctxBProxyAfterSave);
                        break;
                    case GarritixDefinitionManager.GarritixListId._187List:
                    case GarritixDefinitionManager.GarritixListId._186List:
                        var ctxBProxyServiceCall = context as GarritixContextBelegProxyServiceCall;
                        this.BelegProxyServiceCall(ctxBProxyServiceCall);
                        break;
                    case GarritixDefinitionManager.GarritixListId._227List:
                    case GarritixDefinitionManager.GarritixListId._226List:
                        var ctxBProxyBelegToContainer = context as GarritixContextBelegProxyBelegToContainer;
                        this.BelegProxyBelegToContainer(ctxBProxyBelegToContainer);
                        break;
                    case GarritixDefinitionManager.GarritixListId._225List:
                    case GarritixDefinitionManager.GarritixListId._224List:
                        var ctxBProxyContainerToBeleg = context as GarritixContextBelegProxyContainerToBeleg;
                        this.BelegProxyContainerToBeleg(ctxBProxyContainerToBeleg);
                        break;
                    case GarritixDefinitionManager.GarritixListId._250List:
                    case GarritixDefinitionManager.GarritixListId._249List:
                        var ctxBPosProxyBelegPosToContainerPos = context as GarritixContextBelegPositionProxyBelegPositionToContainerPosition;
                        this.BelegPositionProxyBelegPositionToContainerPosition(ctxBPosProxyBelegPosToContainerPos);
                        break;
                    case GarritixDefinitionManager.GarritixListId._248List:
                    case GarritixDefinitionManager.GarritixListId._247List:
                        var ctxBPosProxyContainerPosToBelegPos = context as GarritixContextBelegPositionProxyContainerPositionToBelegPosition;
                        this.BelegPositionProxyContainerPositionToBelegPosition(ctxBPosProxyContainerPosToBelegPos);
                        break;
                    // This call passes the context's Mandant and LagerplatzBuchung rather than the
                    // context itself; the following stock booking cases pass the whole context.
                    case GarritixDefinitionManager.GarritixListId._512List:
                        var garritixContextLagerbuchungProxyAfterLoad = context as GarritixContextLagerbuchungProxyAfterLoad;
                        GarritixProxyHandler.LagerbuchungProxyAfterLoad(garritixContextLagerbuchungProxyAfterLoad.Mandant, garritixContextLagerbuchungProxyAfterLoad.LagerplatzBuchung);
                        break;
                    case GarritixDefinitionManager.GarritixListId._497List:
                        var garritixContextLagerbuchungProxyEnable = context as GarritixContextLagerbuchungProxyEnable;
                        GarritixProxyHandler.LagerbuchungProxyEnable(garritixContextLagerbuchungProxyEnable);
                        break;
                    case GarritixDefinitionManager.GarritixListId._494List:
                        var garritixContextLagerbuchungProxyContainerToLagerbuchung = context as GarritixContextLagerbuchungProxyContainerToLagerbuchung;
                        GarritixProxyHandler.LagerbuchungProxyDataContainerToLagerbuchung(garritixContextLagerbuchungProxyContainerToLagerbuchung);
                        break;
                    case GarritixDefinitionManager.GarritixListId._495List:
                        var garritixContextLagerbuchungProxyLagerbuchungToContainer = context as GarritixContextLagerbuchungProxyLagerbuchungToContainer;
                        GarritixProxyHandler.LagerbuchungProxyLagerbuchungToDataContainer(garritixContextLagerbuchungProxyLagerbuchungToContainer);
                        break;
                    case GarritixDefinitionManager.GarritixListId._515List:
                        var garritixContextLagerbuchungProxyContainerChargeToLagerbuchungCharge = context as GarritixContextLagerbuchungProxyContainerChargeToLagerbuchungCharge;
                        GarritixProxyHandler.LagerbuchungProxyContainerChargeToLagerbuchungCharge(garritixContextLagerbuchungProxyContainerChargeToLagerbuchungCharge);
                        break;
                    case GarritixDefinitionManager.GarritixListId._516List:
                        var garritixContextLagerbuchungProxyLagerbuchungChargeToContainerCharge = context as GarritixContextLagerbuchungProxyLagerbuchungChargeToContainerCharge;
                        GarritixProxyHandler.LagerbuchungProxyLagerbuchungChargeToDataContainerCharge(garritixContextLagerbuchungProxyLagerbuchungChargeToContainerCharge);
                        break;
                }
                // Reached after every handled case and by ids that match no case, which do
                // nothing.
                return true;
            }
            catch (Exception ex)
            {
                // Exceptions from any case end up here and are logged; the result is false, but
                // Cancel is not set on this path.
                TraceLog.LogException(ex);
                return false;
            }
        }

        /// <summary>
        /// Deletes pallet inventory records for the Mandant through DeleteNotExistingInventur
        /// before the count is taken over. On failure the exception is logged and also added to the
        /// inventory's Errors list, passing false as the second argument. It then returns false,
        /// which makes Entry cancel the takeover.
        /// </summary>
        private static bool InventurBeforeUebernahme(GarritixContextBeforeInventurUebernahme ctxInvBeforeUebernahme)
        {
            try
            {
                PalettenDataInventur.DeleteNotExistingInventur(ctxInvBeforeUebernahme.Mandant);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                ctxInvBeforeUebernahme.Inventur.Errors.AddException(ex, false);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Removes pallet inventory data tied to the deleted count list, identified by Mandant and
        /// ZaehlisteId. Errors are only logged, so the delete in the host goes ahead regardless.
        /// </summary>
        private static void InventurAfterDelete(GarritixContextAfterInventurDelete ctxInventurAfterDelete)
        {
            try
            {
                PalettenDataInventur.DeleteInventur(ctxInventurAfterDelete.Mandant, ctxInventurAfterDelete.ZaehlisteId);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// Computes load-carrier data when a document is saved. The flag belnetorRENROZOIgnoreGARRITIX
        /// lets a caller skip this step: any non-zero value returns before the manager runs.
        /// </summary>
        private void BelegSave(GarritixContextBeleg ctxBSaveContext)
        {
            try
            {
                // Seeds the flag with 0 when it is absent, so the read below always finds a value
                // and a document without the flag is processed normally.
                if (!ctxBSaveContext.Beleg.GarritixProperties.ExistParameter("belnetorRENROZOIgnoreGARRITIX"))
                    ctxBSaveContext.Beleg.GarritixProperties.ShortValues["belnetorRENROZOIgnoreGARRITIX"] = 0;
                if (ctxBSaveContext.Beleg.GarritixProperties.ShortValues["belnetorRENROZOIgnoreGARRITIX"] != 0)
                    return;

                // The manager is built from the saved document and runs only when the document's
                // type carries load carriers; other document types pass through unchanged.
                var manager = LadungstraegerManager.GetFromBeleg(ctxBSaveContext.Mandant, ctxBSaveContext.Beleg);

                if (manager.BelegartMitLadungstraeger())
                    manager.Execute();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// After the shared proxy load, the load-carrier container is fetched for this document and
        /// stored only as JSON text. The object property is filled later, by the service call or
        /// container-to-document handlers, which deserialize this text.
        /// </summary>
        private void BelegProxyAfterLoad(GarritixContextBelegProxyAfterLoad ctxBProxyAfterLoadContext)
        {
            try
            {
                GarritixProxyHandler.HandleBelegProxyAfterLoad(ctxBProxyAfterLoadContext);
                var ladungstraegerContainer = LadungstraegerDataAbf.GetLadungstraegerContainer(ctxBProxyAfterLoadContext.Mandant, ctxBProxyAfterLoadContext.Beleg);
                ctxBProxyAfterLoadContext.Beleg.GarritixProperties.StringValues["belnetorPalettenLadungstraegerJson"] = JsonConvert.SerializeObject(ladungstraegerContainer);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// Only forwards to the shared proxy handler; load-carrier properties are not touched after
        /// save.
        /// </summary>
        private void BelegProxyAfterSave(GarritixContextBelegProxyAfterSave ctxBProxyAfterSaveContext)
        {
            try
            {
                GarritixProxyHandler.HandleBelegProxyAfterSave(ctxBProxyAfterSaveContext);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// Handles two service call names itself and hands every other name to the shared proxy
        /// handler.
        /// </summary>
        private void BelegProxyServiceCall(GarritixContextBelegProxyServiceCall ctxBProxyServiceCallContext)
        {
            try
            {
                var mandant = ctxBProxyServiceCallContext.Mandant;
                var curBeleg = ctxBProxyServiceCallContext.Beleg;
                switch (ctxBProxyServiceCallContext.ServiceCall)
                {
                    // Builds a fresh container from the pallet strings on the article positions,
                    // then merges it into the document's existing container or replaces it.
                    case "LadungstraegerErfassungPrepareDialog":
                        var paletteDal = new PalettenManager(mandant, new BehaviorConfig());
                        var ltPrepContainer = new LadungstraegerContainer();

                        // Only positions of type Artikel are read; positions of other types never
                        // contribute pallets.
                        foreach (var prepPos in ctxBProxyServiceCallContext.Beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel))
                        {
                            // Positions without the pallet string, or with a blank one, are
                            // skipped. This matches the empty string that the
                            // container-to-position copy writes when the field is missing.
                            if (!prepPos.GARRITIXProperties.ExistParameter("belnetorBelegPositionPalettenLadungstraegerVBA"))
                                continue;
                            if (string.IsNullOrWhiteSpace(prepPos.GARRITIXProperties.StringValues["belnetorBelegPositionPalettenLadungstraegerVBA"]))
                                continue;

                            // Entries are split on ";" and fields on "::", dropping empty pieces.
                            // For example, "12::3::1::A-01::5;20::1::2::B-02::8" gives two
                            // entries. In the first, 12 is the id, 3 the version, 1 the carrier
                            // type, "A-01" the address and 5 the quantity.
                            var palettenArray = prepPos.GARRITIXProperties.StringValues["belnetorBelegPositionPalettenLadungstraegerVBA"].Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries).ToList();
                            var palettenList = new PaletteItemCollection();

                            foreach (var palette in palettenArray)
                            {
                                // Each entry must yield at least five fields; a shorter entry
                                // throws on indexing. The catch then ends the whole service call,
                                // and nothing is written to the document.
                                var palettenItemArray = palette.Split(new string[] { "::" }, StringSplitOptions.RemoveEmptyEntries);
                                var palettenId = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt64(palettenItemArray[0]);
                                var palettenVersion = ConversionHelper.ToInt16(palettenItemArray[1]);
                                var palettenlagerTyp = (Ladungstraegertyp)ConversionHelper.ToInt16(palettenItemArray[2]);
                                var palettenlageradresse = ConversionHelper.ToString(palettenItemArray[3]);
                                var palettenmenge = ConversionHelper.ToInt32(palettenItemArray[4]);
                                // The pallet is looked up by its id and version, for example id 12
                                // and version 3 from the first entry above.
                                palettenList.Add(paletteDal.GetPalette(palettenId, palettenVersion));
                            }
                            // Called once per position with that position's pallet list.
                            ltPrepContainer.RefreshLadungstraegerAuto(palettenList);
                        }

                        // Merging needs both the object and its JSON to be present. If either is
                        // missing, the prepared container replaces whatever was there.
                        if (curBeleg.GarritixProperties.ExistParameter("belnetorPalettenLadungstraeger") && curBeleg.GarritixProperties.ExistParameter("belnetorPalettenLadungstraegerJson"))
                        {
                            var belegContainer = (LadungstraegerContainer)curBeleg.GarritixProperties.ObjectValues["belnetorPalettenLadungstraeger"];
                            // New keys are added and known keys get the prepared Anzahl, replacing
                            // the old one rather than adding to it. For example, stored Anzahl 4
                            // and prepared 2 gives 2. Entries only in the stored container are
                            // kept as they are.
                            foreach (var ltPrepAutoItem in ltPrepContainer.LtAuto)
                            {
                                if (!belegContainer.LtAuto.Contains(ltPrepAutoItem.CollectionKey))
                                    belegContainer.LtAuto.Add(ltPrepAutoItem);
                                else
                                    belegContainer.LtAuto.FirstOrDefault(p => p.CollectionKey == ltPrepAutoItem.CollectionKey).Anzahl = ltPrepAutoItem.Anzahl;
                            }
                            // The object and its JSON are written together so the dialog, which
                            // reads the JSON, sees the merged state.
                            curBeleg.GarritixProperties.ObjectValues["belnetorPalettenLadungstraeger"] = belegContainer;
                            curBeleg.GarritixProperties.StringValues["belnetorPalettenLadungstraegerJson"] = JsonConvert.SerializeObject(belegContainer);
                        }
                        else
                        {
                            curBeleg.GarritixProperties.ObjectValues["belnetorPalettenLadungstraeger"] = ltPrepContainer;
                            curBeleg.GarritixProperties.StringValues["belnetorPalettenLadungstraegerJson"] = JsonConvert.SerializeObject(ltPrepContainer);
                        }
                        break;
                    // The JSON text is taken as the result of the dialog and deserialized back
                    // into the object property. The JSON property must already exist at this
                    // point.
                    case "LadungstraegerErfassungClosedDialog":
                        var ltDialogContainer = new LadungstraegerContainer();
                        ltDialogContainer = JsonConvert.DeserializeObject<LadungstraegerContainer>(ctxBProxyServiceCallContext.Beleg.GarritixProperties.StringValues["belnetorPalettenLadungstraegerJson"]);
                        curBeleg.GarritixProperties.ObjectValues["belnetorPalettenLadungstraeger"] = ltDialogContainer;
                        break;
                    default:
                        GarritixProxyHandler.HandleBelegProxyServiceCall(ctxBProxyServiceCallContext);
                        break;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// Copies both JSON strings into the data container when present; the object property never
        /// travels, so the receiving side must rebuild it from the JSON.
        /// </summary>
        private void BelegProxyBelegToContainer(GarritixContextBelegProxyBelegToContainer ctxBProxyBelegToContainerContext)
        {
            try
            {
                if (ctxBProxyBelegToContainerContext.Beleg.GarritixProperties.ExistParameter("belnetorPalettenLadungstraegerJson"))
                    ctxBProxyBelegToContainerContext.DataContainer.Fill("belnetorPalettenLadungstraegerJson", ctxBProxyBelegToContainerContext.Beleg.GarritixProperties.StringValues["belnetorPalettenLadungstraegerJson"]);
                if (ctxBProxyBelegToContainerContext.Beleg.GarritixProperties.ExistParameter("belnetorPalettenLadungstraegerLoadedJson"))
                    ctxBProxyBelegToContainerContext.DataContainer.Fill("belnetorPalettenLadungstraegerLoadedJson", ctxBProxyBelegToContainerContext.Beleg.GarritixProperties.StringValues["belnetorPalettenLadungstraegerLoadedJson"]);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// Restores the JSON from the data container and rebuilds the object from it, keeping the
        /// pair in step. The loaded JSON is copied as text only and has no object partner.
        /// </summary>
        private void BelegProxyContainerToBeleg(GarritixContextBelegProxyContainerToBeleg ctxBProxyContainerToBelegContext)
        {
            try
            {
                if (ctxBProxyContainerToBelegContext.DataContainer.ContainsField("belnetorPalettenLadungstraegerJson"))
                {
                    ctxBProxyContainerToBelegContext.Beleg.GarritixProperties.StringValues["belnetorPalettenLadungstraegerJson"] = Conversion.ToString(ctxBProxyContainerToBelegContext.DataContainer["belnetorPalettenLadungstraegerJson"]);
                    var ltDialogContainer = new LadungstraegerContainer();
                    ltDialogContainer = JsonConvert.DeserializeObject<LadungstraegerContainer>(ctxBProxyContainerToBelegContext.Beleg.GarritixProperties.StringValues["belnetorPalettenLadungstraegerJson"]);
                    ctxBProxyContainerToBelegContext.Beleg.GarritixProperties.ObjectValues["belnetorPalettenLadungstraeger"] = ltDialogContainer;
                }
                if (ctxBProxyContainerToBelegContext.DataContainer.ContainsField("belnetorPalettenLadungstraegerLoadedJson"))
                    ctxBProxyContainerToBelegContext.Beleg.GarritixProperties.StringValues["belnetorPalettenLadungstraegerLoadedJson"] = Conversion.ToString(ctxBProxyContainerToBelegContext.DataContainer["belnetorPalettenLadungstraegerLoadedJson"]);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// After the shared conversion, the pallet string is always filled, using an empty string
        /// when the position lacks it. The container therefore always carries the field.
        /// </summary>
        private void BelegPositionProxyBelegPositionToContainerPosition(GarritixContextBelegPositionProxyBelegPositionToContainerPosition ctxBPosProxyBelegPosToContainerPosContext)
        {
            try
            {
                GarritixProxyHandler.BelegPositionToContainerPosition(ctxBPosProxyBelegPosToContainerPosContext);
                if (ctxBPosProxyBelegPosToContainerPosContext.Position.GARRITIXProperties.ExistParameter("belnetorBelegPositionPalettenLadungstraegerVBA"))
                    ctxBPosProxyBelegPosToContainerPosContext.DataContainerPosition.Fill("belnetorBelegPositionPalettenLadungstraegerVBA", ctxBPosProxyBelegPosToContainerPosContext.Position.GARRITIXProperties.StringValues["belnetorBelegPositionPalettenLadungstraegerVBA"]);
                else
                    ctxBPosProxyBelegPosToContainerPosContext.DataContainerPosition.Fill("belnetorBelegPositionPalettenLadungstraegerVBA", string.Empty);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// The reverse copy likewise always sets the position's pallet string, to the container's
        /// value or an empty string. Preparing the dialog later skips positions whose string is
        /// blank.
        /// </summary>
        private void BelegPositionProxyContainerPositionToBelegPosition(GarritixContextBelegPositionProxyContainerPositionToBelegPosition ctxBPosProxyContainerPosToBelegPosContext)
        {
            try
            {
                GarritixProxyHandler.ContainerPositionToBelegPosition(ctxBPosProxyContainerPosToBelegPosContext);
                if (ctxBPosProxyContainerPosToBelegPosContext.DataContainer.ContainsField("belnetorBelegPositionPalettenLadungstraegerVBA"))
                    ctxBPosProxyContainerPosToBelegPosContext.Position.GARRITIXProperties.StringValues["belnetorBelegPositionPalettenLadungstraegerVBA"] = Conversion.ToString(ctxBPosProxyContainerPosToBelegPosContext.DataContainer["belnetorBelegPositionPalettenLadungstraegerVBA"]);
                else
                    ctxBPosProxyContainerPosToBelegPosContext.Position.GARRITIXProperties.StringValues["belnetorBelegPositionPalettenLadungstraegerVBA"] = string.Empty;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }
    }
}
