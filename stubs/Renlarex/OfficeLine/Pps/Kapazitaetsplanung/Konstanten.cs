// Stand-in for the Renlarex host: constants of capacity planning (Renlarex.OfficeLine.Pps.Kapazitaetsplanung.Konstanten).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Kapazitaetsplanung
{
    public class Konstanten
    {
        public enum RessourcenListeTypKapazitaetsstellenArten
        {
            Masch = 0,
            Pers = 1
        }
    }
}
