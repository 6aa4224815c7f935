/*
 * A plain settings object with no logic of its own: CheckLieferterminMode starts at 0,
 * LieferterminMax stays at DateTime.MinValue until set, and the six bool flags start as false.
 */
using System;

namespace belnetor.Mde.Belegfreigabe
{
    public class BelegfreigabeBehaviourConfiguration
    {
        public short CheckLieferterminMode { get; set; } = 0;
        public bool KeinePruefungVorhandeneFreigaben { get; set; }
        public bool KeinePruefungLagerbestandReservierungen { get; set; }
        public bool KeinePruefungKreditlimit { get; set; }
        public bool KeinePruefungLiefersperre { get; set; }
        public DateTime LieferterminMax { get; set; }
        public bool KeinePruefungAnzahlFreizugebenderPositionen { get; set; }
        public bool VorhandeneFreigabenAusSollbelegenEntfernenWithoutMessage { get; set; }
    }
}
