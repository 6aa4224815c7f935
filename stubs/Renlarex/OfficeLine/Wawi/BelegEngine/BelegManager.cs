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

        /// <summary>Adds the surcharges of document <paramref name="belegHandle"/> to <paramref name="zuschlaege"/> for <paramref name="beleg"/>;
        /// false when that document does not exist. The flag and number (015 passes False, 0) change nothing in the stand-in.</summary>
        public static bool FillZuschlagsCollection(Mandant mandant, Beleg beleg, int belegHandle, bool flag, int wert, BelegZuschlagCollection zuschlaege)
        {
            var quelle = new Beleg(mandant, beleg.Erfassungsart);
            if (!quelle.Load(belegHandle)) return false;
            foreach (var z in quelle.Zuschlaege)
                zuschlaege.Add(new BelegZuschlag(beleg) { Zuschlagsart = z.Zuschlagsart, Kontocode = z.Kontocode, Sachkonto = z.Sachkonto, Steuerklasse = z.Steuerklasse,
                    Steuercode = z.Steuercode, SteuercodeKennzeichen = z.SteuercodeKennzeichen, Sortierung = z.Sortierung, Zuschlagsbetrag = z.Zuschlagsbetrag, IstSkontierfaehig = z.IstSkontierfaehig });
            return true;
        }

        /// <summary>Adds the graduated discounts of document <paramref name="belegHandle"/> to <paramref name="staffelrabatte"/> for <paramref name="beleg"/>;
        /// false when that document does not exist. The flag and number (015 passes False, 0) change nothing in the stand-in.</summary>
        public static bool FillStaffelrabattCollection(Mandant mandant, Beleg beleg, int belegHandle, bool flag, int wert, BelegStaffelrabattCollection staffelrabatte)
        {
            var quelle = new Beleg(mandant, beleg.Erfassungsart);
            if (!quelle.Load(belegHandle)) return false;
            foreach (var r in quelle.Staffelrabatte)
                staffelrabatte.Add(new BelegStaffelrabatt(beleg) { Rabattart = r.Rabattart, Rabattbasis = r.Rabattbasis, RabattProzent = r.RabattProzent, Rabattwert = r.Rabattwert,
                    StaffelWert = r.StaffelWert, Sortierung = r.Sortierung });
            return true;
        }
    }
}
