/*
 * Prints shipping unit labels and puts the label printer onto the positions of a production order.
 * PrintVersandeinheit looks up a pallet master for each key, hands all of them to a print manager
 * together with the print configurations, then runs the manager under the current user's name and
 * prints. UpdateDruckerFaBeleg takes the printer from each work step's workstation through
 * GetDruckerArbeitsplatz and writes it into a user-defined field of that position.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared.Texts;
using Renlarex.OfficeLine.Data.Entities;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Sage100.Wawi.RENROZO.Verarbeitung;
using belnetor.Shared.Data;
using belnetor.RENROZO.Paletten;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Lager;
using System.Data.SqlClient;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung
{
    public static class EtikettierungHelper
    {
        /// <summary>
        /// Each key has the form "serial:year", for example "123456:1". Parts that fail to parse
        /// become 0; a key without a colon throws IndexOutOfRangeException. Any unit that is not
        /// found aborts the whole call before anything is printed.
        /// </summary>
        public static void PrintVersandeinheit(Mandant mandant, List<string> versandeinheitenKeys, List<DruckConfig> druckConfigs)
        {
            var behaviorFlags = new BehaviorConfig();
            // One pallet manager with default behavior flags serves the lookups of all keys.
            var palettenManager = new PalettenManager(mandant, behaviorFlags);
            List<PaletteItem> versandeinheiten = new List<PaletteItem>();
            foreach (var s in versandeinheitenKeys)
            {
                long.TryParse(s.Split(':')[0], out long seriennummer);
                short.TryParse(s.Split(':')[1], out short belegJahr);

                var vorratsPalette = palettenManager.GetPaletteStamm(seriennummer, belegJahr) ?? throw new OfficeLineException(string.Format("Versandeinheit {0}:{1} nicht gefunden.", seriennummer, belegJahr));

                versandeinheiten.Add(vorratsPalette);
            }

            // The manager is filled with all units first and then run, so a lookup failure above
            // leaves it unused.
            var manager = new PalettenPrintManager();

            manager.AddPaletten(mandant, versandeinheiten, true, druckConfigs);

            manager.Execute(mandant, mandant.Benutzer.Name);

            manager.Print(mandant, false);
        }

        public static void UpdateDruckerFaBeleg(Mandant mandant, Beleg beleg)
        {
            if(!beleg.Positionen.Any(p => p.RessourceTyp == "AG"))
            {
                return;
            }            

            // Only positions with resource type "AG" are looked at. A position whose workstation
            // has no printer keeps its current field value; it is not cleared.
            foreach (var pos in beleg.Positionen.Where(p => p.RessourceTyp == "AG"))
            {
                var druckerArbeitsplatz = GetDruckerArbeitsplatz(mandant, pos.RessourceNummerAG);

                if (!string.IsNullOrEmpty(druckerArbeitsplatz))
                    pos.set_UserDefinedProperty("USER_DruckerVEEtikettierung", druckerArbeitsplatz);
            }
        }

        /// <summary>
        /// Returns null when the workstation is not found in this client and also when its printer
        /// field is empty, so callers get one value for "no printer" and never an empty string.
        /// </summary>
        public static string GetDruckerArbeitsplatz(Mandant mandant, string arbeitsplatz)
        {
            var arbeitsplatzEntity = mandant.MainDevice.Entities.PpsArbeitsplaetze.GetItem(arbeitsplatz, mandant.Id);

            if (arbeitsplatzEntity == null || string.IsNullOrEmpty(ConversionHelper.ToString(arbeitsplatzEntity.UserDefinedFields["USER_DruckerVEEtikettierung"].Value))) return null;

            return ConversionHelper.ToString(arbeitsplatzEntity.UserDefinedFields["USER_DruckerVEEtikettierung"].Value);
        }
    }
}
