/*
 * Key holders for count-list positions; each joins its fields with colons into one string, and the
 * serial variant is filled from query rows in InventurProvider.
 */
#region


#endregion

namespace belnetor.Sage100.Integration.Lager
{
    public class IVBelPosKeyReference
    {
        public int ZaehllisteId { get; set; }
        public int Position { get; set; }

        public string PosKey
        {
            get { return $"{ZaehllisteId}:{Position}"; }
        }
    }

    public class IVBelPosSerienNrKeyReference
    {
        public int ZaehllisteId { get; set; }
        public int Position { get; set; }
        public int PlatzId { get; set; }
        public string Seriennummer { get; set; }

        public string PosKey
        {
            // PlatzId is not part of this key: list 3, position 8, serial X1 gives 3:8:X1 for any
            // place.
            get { return $"{ZaehllisteId}:{Position}:{Seriennummer}"; }
        }
    }
}
