// Own helper functions of the Konsilager module, written from their callers (070, 071, 163).
using System;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using static belnetor.Sage100.Wawi.KonsiLager.Helper.KonsiLagerKonstanten;

namespace belnetor.Sage100.Wawi.KonsiLager.Helper
{
    public static class KonsiLagerFunctions
    {
        /// <summary>True when the document's address has a Konsi storage place for this document type.</summary>
        public static bool HatBelegKonsilagerplatz(Mandant man, Beleg beleg) => (KonsiLagerAdresseData.Get(man, beleg)?.KonsiLagerplatzId ?? 0) != 0;

        /// <summary>The Konsi storage place when it is the source (quelle) resp. the target of the transfer direction, else 0.</summary>
        public static int GetKonsiLagerplatzId(Mandant man, Beleg beleg, bool quelle)
        {
            var adresse = KonsiLagerAdresseData.Get(man, beleg);
            if (adresse == null) return 0;
            switch (adresse.LagerUmbRichtung)
            {
                case ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachPos:
                case ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachHauptlager:
                case ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachHauptWe:
                case ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachHauptWa:
                    return quelle ? adresse.KonsiLagerplatzId : 0;
                case ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungPosNachKonsi:
                case ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptlagerNachKonsi:
                case ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptWeNachKonsi:
                case ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptWaNachKonsi:
                    return quelle ? 0 : adresse.KonsiLagerplatzId;
                default:
                    return 0;
            }
        }

        /// <summary>Questions of the stock engine during Konsi bookings: logged, the engine's default answer stays.</summary>
        public static void Message_MessageBox(object sender, Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs e) =>
            TraceLog.Logger.Information("KonsiLager: " + e?.Text);

        /// <summary>Opens the licence registration of the Konsilager module.</summary>
        public static void LizenzEdit(Mandant man, ApplicationStateInfo errors) =>
            Security.LicenseEdit(man, SecurityApp, SecurityAppName, SecurityAppRevision, false, false, errors);
    }
}
