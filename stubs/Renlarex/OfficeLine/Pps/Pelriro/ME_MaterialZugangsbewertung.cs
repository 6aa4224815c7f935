// Stand-in for the Renlarex host: the valuation of material receipts (Renlarex.OfficeLine.Pps.Pelriro.ME_MaterialZugangsbewertung).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Pelriro
{
    public enum ME_MaterialZugangsbewertung
    {
        AutomatischeErkennung = 0,
        PositionsWeiseKomplettenEinstandspreisZurueckschreiben = 1
    }
}
