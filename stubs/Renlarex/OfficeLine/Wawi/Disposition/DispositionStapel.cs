// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Disposition.DispositionStapel: the header of a
// disposition stack as the host's disposition engine holds it while it builds lines (ELBELORDispoStapel).
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.Disposition
{
    public class DispositionStapel
    {
        public DispositionStapel(Mandant mandant)
        {
            Mandant = mandant;
        }

        public Mandant Mandant { get; }
        public string Stapelkennung { get; set; }
        public int Bestellwoche { get; set; }
        public int Dispositionswoche { get; set; }
        public DateTime Bestelltermin { get; set; }
        public DateTime Dispositionstermin { get; set; }
        public int AnzahlBestellvorschlaege { get; set; }
        public int AnzahlFertigungsanforderungen { get; set; }
        public int AnzahlFremdfertigung { get; set; }
        public bool MitGebindefaktor { get; set; }
        public bool MitMindestbestellmenge { get; set; }
    }
}
