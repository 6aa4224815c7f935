// Stand-in for the Renlarex host: document engine helpers (Renlarex.OfficeLine.Wawi.BelegEngine.BelegManager).
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public static class BelegManager
    {
        /// <summary>A new position may be added while the document is not handed to accounting and has no follow-up document.</summary>
        public static bool CanAddNewPosition(Mandant mandant, Beleg beleg) => beleg != null && beleg.FibuHandle == 0 && !beleg.HatFolgebeleg;

        /// <summary>Payment terms of document <paramref name="belegHandle"/>: one line, due on the document date, over the gross amount.</summary>
        public static void FillZkdCollection(Mandant mandant, Erfassungsart erfassungsart, int belegHandle, bool skontoZieltag, int mindestZahlungsziel, ref BelegZkdCollection zkds)
        {
            var beleg = new Beleg(mandant, erfassungsart);
            if (!beleg.Load(belegHandle)) return;
            zkds = zkds ?? new BelegZkdCollection();
            zkds.Add(new BelegZkd { Faelligkeit = beleg.Belegdatum.AddDays(mindestZahlungsziel), Betrag = beleg.Bruttobetrag });
        }
    }
}
