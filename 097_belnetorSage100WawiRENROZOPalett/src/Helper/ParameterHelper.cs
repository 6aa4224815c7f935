/*
 * Dictionary helpers. SetParameter adds or overwrites a value by name. GetParameter returns
 * default(T) for a missing or null entry and otherwise casts, which throws InvalidCastException
 * when the stored type does not fit T.
 */
using Renlarex.Core.Tools;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
    public static class ParameterHelper
    {
        public static void SetParameter<T>(Dictionary<string, object> Parameters, string name, T prm)
        {
            if (Parameters.ContainsKey(name))
                Parameters[name] = prm;
            else
                Parameters.Add(name, prm);
        }

        public static T GetParameter<T>(Dictionary<string, object> Parameters, string name)
        {
            if (Parameters.ContainsKey(name) && Parameters[name] == null)
                return default(T);

            if (Parameters.ContainsKey(name))
                return (T)Parameters[name];

            return default(T);
        }
    }
}
