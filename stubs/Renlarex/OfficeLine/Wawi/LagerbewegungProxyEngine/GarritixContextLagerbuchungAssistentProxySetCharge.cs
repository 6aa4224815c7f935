// Stand-in for the Renlarex host: the GARRITIX context of AbLagerbuchungLagerassistent: a batch is set in the stock
// assistant; the handlers may fill its expiry date and long text (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
// Built by the host from the bag: Artikelnummer, AuspraegungId, Charge, Verfallsdatum, Langtext.
using System;
using System.Globalization;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class GarritixContextLagerbuchungAssistentProxySetCharge : GarritixContextEngine
    {
        public GarritixContextLagerbuchungAssistentProxySetCharge(Mandant mandant, LagerassistentHandler handler, ChargenPosition chargenPosition)
            : base(mandant, GarritixDefinitionManager.GarritixListId.AbLagerbuchungLagerassistent)
        {
            LagerassistentHandler = handler;
            ChargenPosition = chargenPosition;
        }

        public LagerassistentHandler LagerassistentHandler { get; }
        public ChargenPosition ChargenPosition { get; }

        /// <summary>The context the host passes when a batch is typed into the assistant, from the bag's values.</summary>
        public static GarritixContextLagerbuchungAssistentProxySetCharge FromBag(Mandant mandant, Renlarex.OfficeLine.Shared.ParameterBag bag)
        {
            string V(string k) => bag.StringValues.ContainsKey(k) ? bag.StringValues[k] : null;
            var handler = new LagerassistentHandler { ArtikelData = new ArtikelData { Artikelnummer = V("Artikelnummer"), AuspraegungId = int.TryParse(V("AuspraegungId"), out var a) ? a : 0 } };
            var pos = new ChargenPosition
            {
                Charge = V("Charge"),
                Verfallsdatum = DateTime.TryParse(V("Verfallsdatum"), CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d : DateTime.MinValue,
                Langtext = V("Langtext")
            };
            return new GarritixContextLagerbuchungAssistentProxySetCharge(mandant, handler, pos) { Bag = bag };
        }
    }
}
