// Stand-in for the Renlarex host: the batches the stock assistant withdraws or adds (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using System.Collections.Generic;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class ChargenPositionCollection : List<ChargenPosition>
    {
        /// <summary>Adds the batch on the place; false (and the entry already there) when the batch is on that place already.</summary>
        public bool TryAdd(ChargenEintrag charge, int platzHandle, string kurzbezeichnung, out ChargenPosition chargenPosition)
        {
            chargenPosition = Find(c => c.PlatzHandle == platzHandle && c.Charge == charge.Charge);
            if (chargenPosition != null) return false;
            chargenPosition = new ChargenPosition
            {
                Charge = charge.Charge,
                Menge = charge.Menge,
                Verfallsdatum = charge.Verfallsdatum ?? System.DateTime.MinValue,
                Langtext = charge.Langtext,
                PlatzHandle = platzHandle,
                Kurzbezeichnung = kurzbezeichnung
            };
            Add(chargenPosition);
            return true;
        }
    }
}
