// Stand-in for the Renlarex host: a list of Artikel rows (Renlarex.OfficeLine.Data.Entities.Main.ArtikelSet), the answer of Artikel.GetList (063).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ArtikelSet : List<ArtikelItem>
    {
    }
}
