// Stand-in for the Renlarex host: the feedback types of production (Renlarex.OfficeLine.Pps.Pelriro.RueckmeldungTypEnum).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Pelriro
{
    public enum RueckmeldungTypEnum : short
    {
        // the values of ELBELORPpsRueckmeldungen.Typ
        Arbeitsplatz = 1,
        ArbeitsplatzRuesten = 1,
        ArbeitsplatzStueck = 1,
        Artikelentnahme = 2,
        Materialrueckmeldung = 2,
        Kosten = 3,
        StillstandZurueckgesetzt = 4,
        FremdfertigungAbgeschlossen = 5,
        Fertigungsmeldung = 6,
        Fertigmeldung = 6,
        Verschnitt = 7,
        Notiz = 9,
        // name of the MDE release (015): a material issue
        Abgang = Artikelentnahme,
        // names of 181 (pallets of production): the receipt of the finished article, the scrap booked back (VS)
        Einlagerung = Fertigmeldung,
        VertrieblicheRetoure = Verschnitt
    }
}
