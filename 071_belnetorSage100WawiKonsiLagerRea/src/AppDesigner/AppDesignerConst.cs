/*
 * Groups string constants in nested structs, one level per context-menu path; the only entry names
 * the registration action.
 */
namespace belnetor.Sage100.Wawi.KonsiLager.RealTimeData.AppDesigner
{
    public static class AppDesignerConst
    {
        public struct ContextMenus
        {
            public struct Grundlagen
            {
                public struct GrundlagenMandant
                {
                    public const string Registrierung = "Registrierung";
                }
            }
        }
    }
}
