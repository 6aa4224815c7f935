// Own missing helper of 095: a number read from a company property as a member of the enum.
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Pps
{
    public static class EnumConverter
    {
        public static T Convert<T>(short value) where T : struct, Enum => (T)Enum.ToObject(typeof(T), value);
    }
}
