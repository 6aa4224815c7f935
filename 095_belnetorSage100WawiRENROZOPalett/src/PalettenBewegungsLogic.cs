// Own missing logic of 095: when a pallet gets a new movement id (company property 250203727).
namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public enum PalettenBewegungsLogic : short
    {
        /// <summary>No movement ids.</summary>
        Nein = 0,
        /// <summary>A new id when the pallet changes to another warehouse.</summary>
        LagerMove = 1,
        /// <summary>A new id when the pallet changes its location.</summary>
        PalMove = 2,
        /// <summary>An id once per booking line; an existing one is kept.</summary>
        BuchungszeileMerge = 3
    }
}
