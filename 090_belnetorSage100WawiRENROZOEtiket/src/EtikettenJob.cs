/*
 * Holds a label job's message together with an optional error state, which starts out null.
 */
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung
{
    public class EtikettenJob
    {
        public Message Message { get; set; }
        public ApplicationStateInfo Errors { get; set; } = null;
    }
}
