/*
 * Holds the service call names used by the context menus of purchase document positions;
 * BelegServiceCallHandler.HandleBelegPositionServiceCall switches on these exact strings.
 */
namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.AppDesigner
{
    public static class AppDesignerConstants
    {
        public struct ContextMenus
        {
            public struct Belegerfassung
            {
                public struct EkBelegpositionen
                {
                    /// <summary>
                    /// Changing either value requires changing the matching case label in that
                    /// handler as well, or the call will match no case.
                    /// </summary>
                    public const string DialogZusatzkostenZuordnenZuChargeSage100Prepare = "BelnetorZusatzkostenBelegzuordnungChargenPrepareBelegPositionErfassungSitzung";

                    public const string DialogZusatzkostenZuordnenZuPpsSage100Prepare = "BelnetorZusatzkostenBelegzuordnungPpsPrepareBelegPositionErfassungSitzung";
                }      
            }
        }
    }
}
