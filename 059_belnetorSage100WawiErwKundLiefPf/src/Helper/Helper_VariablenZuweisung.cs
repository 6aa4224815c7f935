/*
 * Every reader goes through Wert, so each lookup follows the same null handling. Each typed reader
 * calls Wert twice, once for the emptiness test and once for the conversion, and only non-empty
 * text reaches ConversionHelper.
 */
using System;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData
{
    /// <summary>
    /// Reads a macro parameter by name as a typed value; a missing parameter or an empty value gives
    /// the type's default (strings: empty, dates: null).
    /// </summary>
    public static class Helper_VariablenZuweisung
    {
        /// <summary>
        /// The null-conditional chain returns null both when the parameters are null and when
        /// TryGetItem finds no item.
        /// </summary>
        private static string Wert(NamedParameters parameters, string name) => parameters?.TryGetItem(name)?.Value;

        /// <summary>
        /// Only null becomes empty here; whitespace text is returned unchanged.
        /// </summary>
        public static string ZuweisungVarString(NamedParameters parameters, string name) => Wert(parameters, name) ?? string.Empty;

        /// <summary>
        /// Empty text gives false without calling ConversionHelper.
        /// </summary>
        public static bool ZuweisungVarBool(NamedParameters parameters, string name)
            => !string.IsNullOrEmpty(Wert(parameters, name)) && ConversionHelper.ToBoolean(Wert(parameters, name));

        public static int ZuweisungVarInt(NamedParameters parameters, string name)
            => string.IsNullOrEmpty(Wert(parameters, name)) ? 0 : ConversionHelper.ToInt32(Wert(parameters, name));

        public static short ZuweisungVarInt16(NamedParameters parameters, string name)
            => string.IsNullOrEmpty(Wert(parameters, name)) ? (short)0 : ConversionHelper.ToInt16(Wert(parameters, name));

        public static decimal ZuweisungVarDecimal(NamedParameters parameters, string name)
            => string.IsNullOrEmpty(Wert(parameters, name)) ? 0m : ConversionHelper.ToDecimal(Wert(parameters, name));

        public static DateTime? ZuweisungVarDateTime(NamedParameters parameters, string name)
            => string.IsNullOrEmpty(Wert(parameters, name)) ? (DateTime?)null : ConversionHelper.ToDateTime(Wert(parameters, name));
    }
}
