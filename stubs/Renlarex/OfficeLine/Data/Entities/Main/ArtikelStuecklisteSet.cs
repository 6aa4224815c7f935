// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.ArtikelStuecklisteSet: the elements of a
// bill of materials.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ArtikelStuecklisteSet : List<ArtikelStuecklisteItem>
    {
    }
}
