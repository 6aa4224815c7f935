// Stand-in for the Renlarex host: the GARRITIX context of AbLagerbewegung: a stock booking of the stock movement
// data service is about to be saved (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine). Built by the host from the
// bag: Artikelnummer, AuspraegungsHandle, ChargenPflichtigkeit, and the batch entries Charge1.., Verfallsdatum1..,
// Langtext1.. (numbered from 1).
using System;
using System.Globalization;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class GarritixContextLagerbuchungProxyBeforeSave : GarritixContextEngine
    {
        public GarritixContextLagerbuchungProxyBeforeSave(Mandant mandant, LagerplatzBuchung lagerplatzbuchung)
            : base(mandant, GarritixDefinitionManager.GarritixListId.AbLagerbewegung)
        {
            Lagerplatzbuchung = lagerplatzbuchung;
        }

        public LagerplatzBuchung Lagerplatzbuchung { get; }

        /// <summary>The context the host passes before it saves the booking, from the bag's values.</summary>
        public static GarritixContextLagerbuchungProxyBeforeSave FromBag(Mandant mandant, ParameterBag bag)
        {
            string V(string k) => bag.StringValues.ContainsKey(k) ? bag.StringValues[k] : null;
            var buchung = new LagerplatzBuchung(mandant, DateTime.Today, (short)DateTime.Today.Year)
            {
                Artikelnummer = V("Artikelnummer"),
                AuspraegungsHandle = ConversionHelper.ToInt32(V("AuspraegungsHandle")),
                ChargenPflichtigkeit = ConversionHelper.ToBoolean(V("ChargenPflichtigkeit"))
            };
            for (int i = 1; V("Charge" + i) != null; i++)
                buchung.DataServiceLagerplatzbuchungTransfer.ChargenEintragTransferCollection.Add(new ChargenEintragTransfer
                {
                    Charge = V("Charge" + i),
                    Verfallsdatum = DateTime.TryParse(V("Verfallsdatum" + i), CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d : (DateTime?)null,
                    Langtext = V("Langtext" + i)
                });
            return new GarritixContextLagerbuchungProxyBeforeSave(mandant, buchung) { Bag = bag };
        }
    }
}
