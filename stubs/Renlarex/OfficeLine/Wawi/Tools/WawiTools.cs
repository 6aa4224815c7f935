// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Tools.WawiTools: the table hint text for a query.
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public static class WawiTools
    {
        public enum HintType
        {
            None = 0,
            ReadUncommitted = 1,
            UpdLock = 2
        }

        /// <summary>The table hint as SQL Server writes it after a table name (" WITH (READUNCOMMITTED)").</summary>
        public static string GetWithHint(HintType hint)
        {
            switch (hint)
            {
                case HintType.ReadUncommitted: return " WITH (READUNCOMMITTED)";
                case HintType.UpdLock: return " WITH (UPDLOCK)";
                default: return string.Empty;
            }
        }
    }
}
