// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.ChargenSet: the batches MainEntities.Chargen
// fetched by clause parameters.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ChargenSet : List<ChargenItem> { }
}
