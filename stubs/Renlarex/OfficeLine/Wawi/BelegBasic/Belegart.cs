// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegBasic.Belegart: a document type (KHKVKBelegarten /
// KHKEKBelegarten) by its code and side.
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public class Belegart
    {
        public string Kennzeichen { get; set; } = string.Empty;
        public ErfassungsartEnum Erfassungsart { get; set; }
    }
}
