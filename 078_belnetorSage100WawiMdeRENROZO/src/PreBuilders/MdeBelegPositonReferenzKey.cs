/*
 * Query result key that adds position and referenced position IDs to a Beleg key.
 */
using belnetor.Mde;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;

internal class MdeBelegPositonReferenzKey : MdeBelegKey
{
    public int MdeBelPosId { get; set; }
    public int ReferenzBelPosID { get; set; }
}
