/*
 * Routes host callback events to cost calculations: Entry switches on the context's list id, casts
 * the context to the type that event carries, and builds new managers from that context's Mandant
 * for each call before running one calculation. Saving a document position goes through
 * EkBelegPositionSave, which reads the document type's user property before setting the batch
 * price. Any exception is logged and then rethrown, so the host still sees the failure.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Integration.Telrirel;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using GarritixContextParameterBag = Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.Logic;
using Renlarex.OfficeLine.Shared.Customizing;
using static Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager;
using Constants = belnetor.Sage100.Wawi.Chargenkosten.Constants;

namespace belnetor.Sage100.Wawi.Chargenkosten.GARRITIX
{
    /// <summary>
    /// GARRITIX implementation for the batch cost calculation
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// GARRITIX Handler
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            try
            {
                // Each case casts the context to a specific type, so a context of another type
                // throws InvalidCastException, which is logged and rethrown below.
                switch (context.ListId)
                {
                    case GarritixListId.BelegPos_Save:
                        var c = (GarritixContextBelegPosition)context;
                        return EkBelegPositionSave(c.Mandant, c.BelegPosition);
                    case GarritixListId.BelegPosAEP_AfterCalcPreiseVk:
                        var d = (GarritixContextBelegPosition)context;
                        
                        var configk = new KostenConfig(d.Mandant);
                        var ch = new BelegKostenManager(d.Mandant, configk);
                        ch.CalcVkRoherloes(d.BelegPosition);
                        return true;
                    case GarritixListId.FA_SaveBeleg:
                        var b = (Renlarex.OfficeLine.Pps.Fertigungsauftrag.GarritixContextBeleg)context;

                        var configch = new ChargenKostenManager(b.Mandant);
                        configch.CalculateFa(b.Beleg.BelegHandle);
                        // Execute(true) runs on the same manager instance after CalculateFa has
                        // been given the production order's handle.
                        configch.Execute(true);
                        return true;
                    // Both list ids share one path, and the cast requires the bag's "Rueckmeldung"
                    // entry to hold a Rueckmeldung object.
                    case GarritixListId.FA_UpdateBelegposKosten:
                    case GarritixListId.FA_AfterCalcPreiseRueckmeldung:
                        var dbag = (GarritixContextParameterBag) context;
                        var rmd = (Rueckmeldung)dbag.Bag.ObjectValues["Rueckmeldung"];
                        var ch2 = new ChargenKostenManager(dbag.Mandant);
                        ch2.CalcPreisePpsRueckmeldung(rmd);
                        return true;
                    case GarritixListId.FA_AfterRueckmeldungSave: // Ist eigentlich für Verbrauchswerte, aber es wird dafür auch der Rückmelde Beleg löscht, wenn ein Rückmeldung gelöscht wird.
                        var d1 = (GarritixContextParameterBag)context;

                        var rmd1 = (Rueckmeldung)d1.Bag.ObjectValues["Rueckmeldung"];
                        var configauftrag = new AuftragKostenManager(d1.Mandant, new KostenConfig(d1.Mandant),null);
                        configauftrag.HandlePpsDelete(rmd1); // Falls eine Rückmeldung gelöscht wird, wird der Beleg gelöscht!
                        return true;
                      
                    // Every branch, including EkBelegPositionSave, returns true, so the return
                    // value never signals failure; problems surface only as exceptions.
                    default:
                        return true;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // A bare throw keeps the original stack trace for the host after logging.
                throw;
            }
        }

        private bool EkBelegPositionSave(Renlarex.OfficeLine.Engine.Mandant mandant, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
        {
            var ch = new BelegKostenManager(mandant, new KostenConfig(mandant));

            // The property value is converted to Int16 and cast to the enum, and only the
            // Kalkulatorisch value is checked below.
            var calcModus = (Constants.ChargenPreisCalculateModus)ConversionHelper.ToInt16((BelegartExt.UserProperties(belPos.Parent.Belegart, mandant)["USER_ChargenpreisModus"].Value));
            // The config is created for this call, so turning off the purchase unit price
            // overwrite affects only this SetChargenPreis call.
            if (calcModus == Constants.ChargenPreisCalculateModus.Kalkulatorisch) ch.Config.EkEinzelpreisOverwrite = false;
            ch.SetChargenPreis(belPos);

            return true;
        }
    }
}
