// Stand-in for the Renlarex host: the mode of the stock assistant's dialog (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine):
// a set of flags.
using System;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class DialogModusDetails
    {
        [Flags]
        public enum DialogModusFlags
        {
            None = 0,
            EntnahmeAllowed = 1,
            DataOnly = 2,
            mdeErfassung = 4,
            Bewegung = 8
        }

        public DialogModusFlags Modus { get; private set; }

        public void SetModus(DialogModusFlags flag) => Modus |= flag;

        public bool HasModus(DialogModusFlags flag) => (Modus & flag) == flag;
    }
}
