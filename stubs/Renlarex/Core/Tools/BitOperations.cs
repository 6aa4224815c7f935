// Stand-in for the Renlarex host type Renlarex.Core.Tools.BitOperations: flag tests on integer fields.
namespace Renlarex.Core.Tools
{
    public static class BitOperations
    {
        /// <summary>True when every bit of flag is set in value.</summary>
        public static bool IsTrue(long value, long flag) => (value & flag) == flag && flag != 0;
        public static bool IsTrue(this System.Enum value, System.Enum flag) => IsTrue(System.Convert.ToInt64(value), System.Convert.ToInt64(flag));
        public static bool IsTrue(this short value, System.Enum flag) => IsTrue(value, System.Convert.ToInt64(flag));

        /// <summary>The value with the bits of <paramref name="bit"/> set (or cleared).</summary>
        public static int SetBit(int value, int bit, bool set) => set ? value | bit : value & ~bit;
    }
}
