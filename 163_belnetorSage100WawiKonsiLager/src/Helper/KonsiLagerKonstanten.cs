// Own constants of the Konsilager module (absent from the first commit; written from their callers).
namespace belnetor.Sage100.Wawi.KonsiLager.Helper
{
    public static class KonsiLagerKonstanten
    {
        /// <summary>Licence application of the Konsilager module.</summary>
        public const short SecurityApp = 63;
        public const string SecurityAppName = "belnetor Konsilager";
        public const short SecurityAppRevision = 1;

        /// <summary>Direction of the consignment transfer (abaKonsiLagerAdresse.LagerUmbRichtung).</summary>
        public enum ModesUmbuchungsrichtungKonsi
        {
            ModeUmbuchungsrichtungKeine = 0,
            ModeUmbuchungsrichtungKonsiNachPos = 1,
            ModeUmbuchungsrichtungPosNachKonsi = 2,
            ModeUmbuchungsrichtungHauptlagerNachKonsi = 3,
            ModeUmbuchungsrichtungKonsiNachHauptlager = 4,
            ModeUmbuchungsrichtungHauptWeNachKonsi = 5,
            ModeUmbuchungsrichtungKonsiNachHauptWe = 6,
            ModeUmbuchungsrichtungHauptWaNachKonsi = 7,
            ModeUmbuchungsrichtungKonsiNachHauptWa = 8,
        }

        /// <summary>Which document the consignment booking is based on (abaKonsiLagerAdresse.Buchungsgrundlage).</summary>
        public enum ModesBelegGrundlageLagerbuchungKonsi
        {
            Konsibeleg = 0,
            Referenzbeleg = 1,
            KonsibelegVomReferenzbeleg = 2,
        }
    }
}
