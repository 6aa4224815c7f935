/*
 * Receives callbacks from the OfficeLine Garritix customizing hook. For the BelegEditierenEK and
 * BelegEditierenVK lists, it hands the edited Beleg to a new VerpackVerordnungRecalcManager
 * through AddNewRecalItem. Both list ids end in the same BelegSave.
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using static Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public class GarritixHandler : Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback
    {
        /// <summary>
        /// Returns false for any other list id. For the two handled ids it returns true even when
        /// the work threw, because the exception is only logged here and not passed on.
        /// </summary>
        public bool Entry(Renlarex.OfficeLine.Shared.Customizing.IGarritixContext context)
        {
            try
            {
                switch (context.ListId)
                 {
                    case GarritixListId.BelegEditierenEK:
                        var contextBeleg = context as GarritixContextBeleg;
                        EKBelegSave(contextBeleg.Mandant, contextBeleg.Beleg);
                        break;

                    case GarritixListId.BelegEditierenVK:
                        var contextBeleg2 = context as GarritixContextBeleg;
                        VKBelegSave(contextBeleg2.Mandant, contextBeleg2.Beleg);
                        break;

                    default:
                       return false;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
            return true;
        }

        private static void EKBelegSave(Mandant mandant, Beleg beleg)
        {
            BelegSave(mandant, beleg);
        }

        private static void VKBelegSave(Mandant mandant, Beleg beleg)
        {
            BelegSave(mandant, beleg);
        }

        /// <summary>
        /// A fresh manager is created on each call, bound to the Beleg's Mandant.
        /// </summary>
        private static void BelegSave(Mandant mandant, Beleg beleg)
        {
            var recalMan = new VerpackVerordnungRecalcManager(mandant);
            recalMan.AddNewRecalItem(beleg);
        }
    }
}
