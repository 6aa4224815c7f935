// Stand-in for the Renlarex host: bit flag tests (Renlarex.Core.Tools.BitOperations).
namespace Renlarex.Core.Tools
{
    public static class BitOperations
    {
        public static bool IsTrue(int value, int flag) => (value & flag) == flag && flag != 0;
    }
}
