// Stand-in for the Renlarex host: constants of capacity planning (Renlarex.OfficeLine.Pps.Kapazitaetsplanung.Konstanten).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Kapazitaetsplanung
{
    public class Konstanten
    {
        public enum RessourcenListeTypKapazitaetsstellenArten
        {
            // the values of ELBELORPpsFaBelegeAGPositionen.RessourceTypAG (1: work place, as the collective feedback selects)
            Masch = 1,
            Pers = 2,
            // the names of another host version for the same values
            Arbeitsplatz = 1,
            Mitarbeiter = 2
        }
    }
}
