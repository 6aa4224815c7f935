using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Chargenkosten.Configuration
{
    public static class ChargenkostenEnum
    {

        public enum AbaGarritixListId
        {
            /// <summary>
            /// The GARRITIX List id der Anzeige-Einstellung
            /// </summary>
            belnetorChargenPreisCalculatorSetChargenPreis = 15
        }

        /// <summary>
        /// Den Berechnungsmodus
        /// </summary>
        public enum ChargenpreisBerechnungsmodus : short
        {
            /// <summary>
            /// Kosten werden nicht ergänzt oder berechnet
            /// </summary>
            BerechnungOhne = 0,

            /// <summary>
            /// Die Kosten zum Beleg werden vollständig getrennt für verschiedene Kostenbereiche ermittelt
            /// </summary>
            BerechnungVollstaendig = -1,

            /// <summary>
            /// Sales costing uses the per-type switches for any mode other than
            /// BerechnungVollstaendig, including this one and BerechnungOhne.
            /// </summary>
            BerechnungDetailliert = 1
        }

        /// <summary>
        /// Names the same three price bases as ChargenBerechnungPreis but numbers them from 1
        /// instead of 0. A value must not be cast from one enum to the other.
        /// </summary>
        public enum PpsKostenberechnungBasis : short
        {
            MittlererEk = 1,
            KalkulatorischerEk = 2,
            LetzterEk = 3
        }

        /// <summary>
        /// The numbers are stored codes and do not follow the listing order.
        /// </summary>
        public enum RueckmeldungsTyp : short
        {
            Arbeitsplatz = 1,
            Fertigmeldung = 6,
            Fremdfertigung = 4,
            Kosten = 3,
            KostenDifferenz = Kosten,
            Material = 2,
            StillStand = 5,
            Verschnitt = 7,
            Werkzeug = 8
        }

        /// <summary>How a manual batch cost record (Zuordnungsart) is assigned: shared over the batch of the
        /// production order, or charged against the gross margin of the sales position.</summary>
        public enum ChargenKostenZuordnungArt : short
        {
            Auftragsbezogen = 1,
            Rohertrag = 2
        }

        public enum ChargenBerechnungPreis : short
        {
            MittlererEk = 0,
            KalkulatorischerEk = 1,
            LetzterEk = 2
        }

        /// <summary>
        /// This numbering differs from RueckmeldungsTyp. For example, Material is 4 here and 2
        /// there, so convert by name, not by number.
        /// </summary>
        public enum KostenType : short
        {
            ArbeitsplatzArbeitsplatz = 0,
            ArbeitsplatzLohn = 1,
            Fremdfertigung = 2,
            Kosten = 3,
            Material = 4,
            StillStandArbeitsplatz = 5,
            StillStandLohn = 6,
            Verschnitt = 7,
            Werkzeug = 8,
            MengeFertigmeldung = 9,
            Zusatzkosten = 10,
            Manuell = 11
        }

        /// <summary>
        /// Lager is 0 and Verkauf is 1. GetConfig treats any other value as the default config.
        /// </summary>
        public enum BerechnungConfigMode : short
        {
            Lager, Verkauf
        }
    }

}
