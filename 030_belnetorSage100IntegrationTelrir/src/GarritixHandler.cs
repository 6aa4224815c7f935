/*
 * Hooks into the host's document events through one Entry method that switches on the list id,
 * casts the context to the matching type and calls one private static handler. Most handlers
 * maintain the integer property "belnetorIgnoreRecalcVpMenge" on article positions: load, clone,
 * copy and transform set it, and the two proxy mappings carry it between positions and data
 * containers. Sales before-save hands the whole document to
 * TelrirelBelegHelper.RecalcMengeVpMenge, and proxy service calls trigger recalculations for the
 * first selected position. Purchase before-save and delete start or remove a temporary inventory
 * replenishment through AbfBelegLagerHelper. The class keeps no state of its own.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel.Helper;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Services;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common.Utilities;

namespace belnetor.Sage100.Integration.Telrirel
{
    /// <summary>
    /// Receives the GARRITIX callbacks for sales and purchase documents and sends each list id to its
    /// handler. Ids that are not listed pass through with no action.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Each listed id casts context to a fixed context type, so a context of another type
        /// raises InvalidCastException, which the catch logs and rethrows. Whenever the method
        /// returns normally it returns true; failures show up only as exceptions.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            try
            {
                switch (context.ListId)
                {
                    case GarritixDefinitionManager.GarritixListId.VKBelegLoad:

                        var ctxVKBelegLoad = (GarritixContextBeleg)context;
                        VkBelegeLoad(ctxVKBelegLoad.Beleg);
                        break;

                    // Clone, copy-values and load-for-transform all end in
                    // HandleVkPositionSetIgnoreRecalc, so the flag on a copied or reloaded
                    // position follows the mandant setting, not the source position.
                    case GarritixDefinitionManager.GarritixListId.VKBelegPositionClone:

                        var ctxVKBelegPositionClone = (GarritixContextBelegPositionCopy)context;
                        VKBelegPositionClone(ctxVKBelegPositionClone.Mandant, ctxVKBelegPositionClone.PositionTo);
                        break;

                    case GarritixDefinitionManager.GarritixListId.VKBelegPositionCopyValues:
                        var ctxVKBelegPositionCopyValues = (GarritixContextBelegPositionCopy)context;
                        VKBelegPositionCopyValues(ctxVKBelegPositionCopyValues.Mandant, ctxVKBelegPositionCopyValues.PositionTo);
                        break;

                    case GarritixDefinitionManager.GarritixListId.VKBelegPositionLoadForTransform:
                        var ctxVKBelegPositionLoadForTransform = (GarritixContextBelegPosition)context;
                        VKBelegPositionLoadForTransform(ctxVKBelegPositionLoadForTransform.Mandant, ctxVKBelegPositionLoadForTransform.BelegPosition);
                        break;

                    // Before-transform and after-transform share one handler, so both contexts
                    // must cast to GarritixContextBelegProxyAfterTransformVorgang.
                    case GarritixDefinitionManager.GarritixListId.VKBelegProxyBeforeTransform:
                    case GarritixDefinitionManager.GarritixListId.VKBelegProxyAfterTransform:
                        var ctxVKBelegProxyAfterTransformVorgang = (GarritixContextBelegProxyAfterTransformVorgang)context;
                        VkBelegProxyAfterTransformVorgang(ctxVKBelegProxyAfterTransformVorgang.Mandant, ctxVKBelegProxyAfterTransformVorgang.Beleg);
                        break;

                    // EKBelegSave runs before the purchase document is written; the EKBelegDelete
                    // case below looks up a helper for the document and removes the temporary
                    // replenishment.
                    case GarritixDefinitionManager.GarritixListId.EKBelegSave:
                        var ctxEKBelegBeforeSave = (GarritixContextBelegBeforeSave)context;
                        EkBelegBeforeSave(ctxEKBelegBeforeSave.Mandant, ctxEKBelegBeforeSave.Beleg);
                        break;

                    case GarritixDefinitionManager.GarritixListId.VKBelegSave:
                        var ctxVKBelegBeforeSave = (GarritixContextBelegBeforeSave)context;
                        VkBelegBeforeSave(ctxVKBelegBeforeSave.Mandant, ctxVKBelegBeforeSave.Beleg);
                        break;

                    case GarritixDefinitionManager.GarritixListId.EKBelegDelete:
                        var ctxVKEKBelegDelete = (GarritixContextBeleg)context;
                        EkBelegSave(ctxVKEKBelegDelete.Beleg);
                        break;

                    // The service call is dispatched a second time, by its name string, in
                    // VkBelegProxyServiceCall.
                    case GarritixDefinitionManager.GarritixListId.VKBelegProxyServiceCall:
                        var ctxVKBelegProxyServiceCall = (GarritixContextBelegProxyServiceCall)context;
                        VkBelegProxyServiceCall(ctxVKBelegProxyServiceCall);

                        break;

                    // This case and the next mirror each other so the flag survives the trip from
                    // position to data container and back.
                    case GarritixDefinitionManager.GarritixListId.VKBelegPositionProxyBelegPositionToContainerPosition:
                        HandleVKBelegPositionProxyBelegPositionToContainerPosition((GarritixContextBelegPositionProxyBelegPositionToContainerPosition)context);
                        break;

                    case GarritixDefinitionManager.GarritixListId.VKBelegPositionProxyContainerPositionToBelegPosition:
                        HandleVKBelegPositionProxyContainerPositionToBelegPosition((GarritixContextBelegPositionProxyContainerPositionToBelegPosition)context);
                        break;

                    case GarritixDefinitionManager.GarritixListId.VKBelegPositionPriceGetPriceSetMengeArt: //je RECHNUNG

                        var ctxVKBelegPositionPriceGetPriceSetMengeArt = (GarritixContextBelegPosition)context;
                        SetArtikelVerkauf(ctxVKBelegPositionPriceGetPriceSetMengeArt.Mandant, ctxVKBelegPositionPriceGetPriceSetMengeArt.BelegPosition);
                        break;
                }

                return true;
            }
            catch (Exception ex)
            {
                // The bare throw keeps the original stack trace after logging.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Marks every article position of a loaded sales document as ignore-recalc, regardless of
        /// the mandant setting used for copies; other position types keep whatever value they had.
        /// </summary>
        private static void VkBelegeLoad(Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            foreach (var pos in beleg.Positionen.Where(b => b.Positionstyp == Positionstyp.Artikel))
            {
                // IgnoreRecalcVpMenge: -1 true, 0 / initial = false
                pos.GARRITIXProperties.IntegerValues["belnetorIgnoreRecalcVpMenge"] = -1;
            }
        }

        private static void VKBelegPositionClone(Renlarex.OfficeLine.Engine.Mandant mandant, BelegPosition position)
        {
            HandleVkPositionSetIgnoreRecalc(mandant, position);
        }

        private static void VKBelegPositionCopyValues(Renlarex.OfficeLine.Engine.Mandant mandant, BelegPosition position)
        {
            HandleVkPositionSetIgnoreRecalc(mandant, position);
        }

        private static void VKBelegPositionLoadForTransform(Renlarex.OfficeLine.Engine.Mandant mandant, BelegPosition position)
        {
            HandleVkPositionSetIgnoreRecalc(mandant, position);
        }

        /// <summary>
        /// Without a reference document handle (0) or when the reference cannot be loaded, nothing
        /// changes. Otherwise each article position with a position in the loaded reference that
        /// has the same VorgangspositionsHandle gets Overwrite called between the two
        /// UserProperties sets and then the flag -1. Positions without a match are skipped and keep
        /// their flag.
        /// </summary>
        private static void VkBelegProxyAfterTransformVorgang(Renlarex.OfficeLine.Engine.Mandant mandant, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            // BEIM TRANSFORM
            // das Vorgangsziel, der Vorgang, wird neu gezogen, d.h. im Transform wird der Vorgang geladen, die Quellbelegzeilen neu JSC
            // die Inhalte aus den UserProps sind nicht gefüllt, da sie nicht miteingezogen werden, daher hier mit neuem JSC die properties checken
            if (beleg.HandleReferenzbeleg == default(int))
                return;

            // The reference is loaded into a new Beleg with the current document's Erfassungsart;
            // nothing in this method saves it.
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg belegFrom = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(mandant, beleg.Erfassungsart);
            bool hasLoaded = belegFrom.Load(beleg.HandleReferenzbeleg);

            if (!hasLoaded)
                return;

            // UserFields VP manuell setzen nach Transform, da die originalen Belegpositionen zwingend Handle haben, um IgnoreRecalcVp abzufragen
            foreach (var pos in beleg.Positionen.Where(b => b.Positionstyp == Positionstyp.Artikel))
            {
                // FirstOrDefault takes the first match, so if several reference positions share
                // the handle only the first one is used.
                var posRef = belegFrom.Positionen.FirstOrDefault(b => b.VorgangspositionsHandle == pos.VorgangspositionsHandle);
                if (posRef == null)
                    continue;

                posRef.UserProperties.Overwrite(pos.UserProperties, null, false);

                // IgnoreRecalcVpMenge: -1 true,0 / initial = false
                pos.GARRITIXProperties.IntegerValues["belnetorIgnoreRecalcVpMenge"] = -1;
            }
        }

        /// <summary>
        /// A new AbfBelegLagerHelper is built on every before-save call and asked to replenish
        /// stock temporarily for the document.
        /// </summary>
        private static void EkBelegBeforeSave(Renlarex.OfficeLine.Engine.Mandant mandant, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            AbfBelegLagerHelper belegNachweisHelper = new AbfBelegLagerHelper(mandant, beleg);
            belegNachweisHelper.ReplenishInventoryTemporarily(mandant);
        }

        private static void VkBelegBeforeSave(Renlarex.OfficeLine.Engine.Mandant mandant, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            // Fuer jede Position im Beleg, wird IgnorRecalcMengeVp berücksichtigt!
            TelrirelBelegHelper.RecalcMengeVpMenge(mandant, beleg);
        }

        /// <summary>
        /// Reached for EKBelegDelete. If GetAbfBelegLagerHelper returns null for the document, the
        /// null-conditional call skips the removal without error.
        /// </summary>
        private static void EkBelegSave(Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            AbfBelegLagerHelper belegLagerHelper = AbfBelegLagerHelper.GetAbfBelegLagerHelper(beleg);
            belegLagerHelper?.ReplenishInventoryTemporarilyDelete();
        }

        /// <summary>
        /// Service names not listed fall through with no action. For
        /// belnetorVkPositionRecalcVPMengeByMenge the position recalculation runs before the
        /// accessory one, and each handler reselects the first selected position itself and repeats
        /// the IstMengeVpManuell check.
        /// </summary>
        private static void VkBelegProxyServiceCall(GarritixContextBelegProxyServiceCall ctxVKBelegProxyServiceCall)
        {
            switch (ctxVKBelegProxyServiceCall.ServiceCall)
            {
                case "belnetorVkPositionRecalcMengeByVPMenge":
                    HandleVkPositionRecalcMengeByMengeVP(ctxVKBelegProxyServiceCall.Mandant, ctxVKBelegProxyServiceCall.Beleg);
                    break;

                case "belnetorVkPositionRecalcVPMengeByMenge":
                    HandleVkPositionRecalcVPMengeByMenge(ctxVKBelegProxyServiceCall.Mandant, ctxVKBelegProxyServiceCall.Beleg);
                    HandleVkPositionRecalcZubehoerVPMengeByMenge(ctxVKBelegProxyServiceCall.Mandant, ctxVKBelegProxyServiceCall.Beleg);
                    break;

                case "belnetorVkPositionRecalcZubehoerVPMengeByMenge":

                    // hier bewusst keine Verarbeitung, auch belnetorVkAllPositionRecalcVPMengeByMenge nicht, alles von belnetorVkPositionRecalcVPMengeByMenge abhängig!
                    break;
            }
        }

        /// <summary>
        /// Non-article positions are left unchanged. Mandant property 250204308 is read on each
        /// call and converted to Int16: a stored 1 stores -1 on the position, a stored 0 stores 0,
        /// and any other nonzero value also stores -1.
        /// </summary>
        private static void HandleVkPositionSetIgnoreRecalc(Renlarex.OfficeLine.Engine.Mandant mandant, BelegPosition position)
        {
            if (position.Positionstyp != Positionstyp.Artikel)
                return;

            var isActive = ConversionHelper.ToInt16(mandant.PropertyManager.GetValue(250204308));
            if (isActive != 0)
                position.GARRITIXProperties.IntegerValues["belnetorIgnoreRecalcVpMenge"] = -1;
            else
                position.GARRITIXProperties.IntegerValues["belnetorIgnoreRecalcVpMenge"] = 0;
        }

        /// <summary>
        /// Works only on the first position whose "IsSelected" bag entry is true. If no position is
        /// selected, nothing is recalculated.
        /// </summary>
        private static void HandleVkPositionRecalcMengeByMengeVP(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            // ExistParameter is checked first, so ShortValues is read only on positions that carry
            // the key; the short converts to a bool and the first true one wins.
            var belegPos = beleg.Positionen.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

            // A position whose MengeVp is marked manual is not recalculated.
            if (belegPos == null || belegPos.IstMengeVpManuell(man))
                return;

            TelrirelBelegHelper.RecalcMengeByMengeVP(man, belegPos);
        }

        /// <summary>
        /// Same selection and manual check as HandleVkPositionRecalcMengeByMengeVP, but the
        /// calculation runs the other way, through RecalcMengeVpByMenge.
        /// </summary>
        private static void HandleVkPositionRecalcVPMengeByMenge(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            var belegPos = beleg.Positionen.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

            if (belegPos == null || belegPos.IstMengeVpManuell(man))
                return;

            TelrirelBelegHelper.RecalcMengeVpByMenge(man, belegPos);
        }

        /// <summary>
        /// Same selection as the two handlers above; it runs right after
        /// HandleVkPositionRecalcVPMengeByMenge and so works on the position as that recalculation
        /// left it.
        /// </summary>
        private static void HandleVkPositionRecalcZubehoerVPMengeByMenge(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            var belegPos = beleg.Positionen.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

            if (belegPos == null || belegPos.IstMengeVpManuell(man))
                return;

            TelrirelBelegHelper.RecalcZubehoerMengeVpByMenge(man, belegPos);
        }

        /// <summary>
        /// Both branches fill the container field, writing 0 when the position has no entry, so the
        /// field is present afterwards in every case.
        /// </summary>
        private static void HandleVKBelegPositionProxyBelegPositionToContainerPosition(GarritixContextBelegPositionProxyBelegPositionToContainerPosition context)
        {
            if (context.Position.GARRITIXProperties.ExistParameter("belnetorIgnoreRecalcVpMenge"))
                context.DataContainerPosition.Fill("belnetorIgnoreRecalcVpMenge", context.Position.GARRITIXProperties.IntegerValues["belnetorIgnoreRecalcVpMenge"]);
            else
                context.DataContainerPosition.Fill("belnetorIgnoreRecalcVpMenge", 0);
        }

        /// <summary>
        /// Reverse of the mapping above. A container without the field resets the position flag to
        /// 0 rather than keeping an older value. A container value of -1 passes through
        /// Conversion.ToInt32 and restores -1 on the position.
        /// </summary>
        private static void HandleVKBelegPositionProxyContainerPositionToBelegPosition(GarritixContextBelegPositionProxyContainerPositionToBelegPosition context)
        {
            if (context.DataContainerPosition.ContainsField("belnetorIgnoreRecalcVpMenge"))
                context.Position.GARRITIXProperties.IntegerValues["belnetorIgnoreRecalcVpMenge"] = Conversion.ToInt32(context.DataContainerPosition["belnetorIgnoreRecalcVpMenge"]);
            else
                context.Position.GARRITIXProperties.IntegerValues["belnetorIgnoreRecalcVpMenge"] = 0;
        }

        /// <summary>
        /// Sets the quantity type of the position from the shared sales option via
        /// SetMengeArtBySharedOptionVerkauf.
        /// </summary>
        private static void SetArtikelVerkauf(Renlarex.OfficeLine.Engine.Mandant mandant, BelegPosition position)
        {
            position.SetMengeArtBySharedOptionVerkauf(mandant);
        }
    }
}
