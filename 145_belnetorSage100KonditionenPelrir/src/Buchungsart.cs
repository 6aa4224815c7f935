/*
 * Holds one posting type's settings as settable properties, checks which tax kinds its
 * Steuereingabe code permits, and sets the currency code only through a Mandant lookup.
 */
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Konditionen.Pelriro {
    public class Buchungsart {
        public int Attrib {get; set;}
        public string Steuervorschlag {get; set;}
        public short Steuereingabe {get; set;}
        public bool Steuervorgabe {get; set;}
        public short Anlagenbuchung {get; set;}
        public string BuchungsText {get; set;}
        public short Error {get; set;}
        public bool Valid {get; set;}
        public bool Cancel {get; set;}
        public string Wkz {get; private set;}

            public bool SteauerValid(string steuerart) {

                // Each kind accepts its own code or a shared one: 5 covers US and VS, 6 covers UH
                // and VH, and 7 covers all four, so code 5 with "UH" gives false.
                switch (steuerart) {
                    case "US":
                    return (Steuereingabe == 1 || Steuereingabe == 5 || Steuereingabe == 7);
                    case "UH":
                    return (Steuereingabe == 2 || Steuereingabe == 6 || Steuereingabe == 7);
                    case "VS":
                    return (Steuereingabe == 3 || Steuereingabe == 5 || Steuereingabe == 7);
                    case "VH":
                    return (Steuereingabe == 4 || Steuereingabe == 6 || Steuereingabe == 7);
                }

                // Any other kind, null included, passes only when Steuervorgabe is off.
                return (!Steuervorgabe);
            }

            public void SetWkz(Mandant man, string value) {

                var waehrung = man.WaehrungsManager.GetWaehrung(value);
                Wkz = waehrung.Wkz;
            }
    }
}
