// Stand-in for the Renlarex host: bit flags in integer status fields (Renlarex.Core.Tools.BitOperations).
using System;

namespace Renlarex.Core.Tools
{
    public static class BitOperations
    {
        /// <summary>The value with the bits of <paramref name="bit"/> set (or cleared).</summary>
        public static int SetBit(int value, int bit, bool set) => set ? value | bit : value & ~bit;
    }
}
