// Stand-in for the Renlarex host: the document data engine's handler (Renlarex.OfficeLine.Wawi.BelegDatenEngine.BelegHandler),
// which turns a document's data container (Erfassungsart, BelID or Belegkennzeichen) into a document of the document engine.
using System;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegDatenEngine
{
    public static class BelegHandler
    {
        /// <summary>The saved document when the container names its BelID, else a new one of the container's document type.</summary>
        public static Beleg FromDataContainer(Mandant mandant, DateTime datum, DataContainer data)
        {
            var beleg = new Beleg(mandant, (Erfassungsart)data.GetValue<int>("Erfassungsart")) { Belegdatum = datum };
            if (data.ContainsField("BelID") && beleg.Load(data.GetValue<int>("BelID"))) return beleg;
            if (data.ContainsField("Belegkennzeichen"))
                beleg.Belegart = new Belegarten(mandant).Belegart(mandant, beleg.Erfassungsart, data.GetValue<string>("Belegkennzeichen"));
            return beleg;
        }
    }
}
