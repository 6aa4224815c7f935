// Own entity of the Konsilager module: one row of abaKonsiLagerAdresse (written from its callers).
using belnetor.Sage100.Wawi.KonsiLager.Helper;

namespace belnetor.Sage100.Wawi.KonsiLager.Entity
{
    public class KonsiLagerAdresseItem
    {
        public int KonsiLagerplatzId { get; set; }
        public string LagerBewegungsart { get; set; }
        public KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi? LagerUmbRichtung { get; set; }
        public KonsiLagerKonstanten.ModesBelegGrundlageLagerbuchungKonsi? Buchungsgrundlage { get; set; }
        public bool HandlePaletten { get; set; }
    }
}
