// Own message texts of the Konsilager module (the first commit names them, no resource file came with it).
namespace belnetor.Sage100.Wawi.KonsiLager.Properties
{
    internal static class Resources
    {
        internal static string ErrSaveLagerjob => "KonsiLager: Der Lagerjob konnte nicht gespeichert werden.";
        internal static string ErrUmbuchungsRichtung => "KonsiLager: Die Umbuchungsrichtung ist nicht festgelegt.";
    }
}
