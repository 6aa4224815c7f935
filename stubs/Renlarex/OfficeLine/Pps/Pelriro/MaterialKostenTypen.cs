// Stand-in for the Renlarex host: the cost types of material bookings (Renlarex.OfficeLine.Pps.Pelriro.MaterialKostenTypen).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Pelriro
{
    public enum MaterialKostenTypen
    {
        LohnProduktivzeit = 3,
        ArbeitsPlatzRuesten = 4,
        ArbeitsPlatzProduktivzeit = 5
    }
}
