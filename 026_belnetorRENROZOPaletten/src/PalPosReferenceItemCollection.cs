using System.Collections.Generic;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>Pallet position references (the quantity changes of shipping units), as the pallet reservations read them.</summary>
    public class PalPosReferenceItemCollection : List<PalPosReferenceItem>
    {
    }
}
