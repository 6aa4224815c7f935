// Stand-in for the Renlarex host: helpers for values that come in from COM clients (Renlarex.Core.Tools.COMInteropHelper,
// also imported as a type by 182): a string that a VB6 client left unset arrives as null and is made "".
namespace Renlarex.Core.Tools
{
    public static class COMInteropHelper
    {
        public static void HandleString(ref string value)
        {
            if (value == null) value = string.Empty;
        }
    }
}
