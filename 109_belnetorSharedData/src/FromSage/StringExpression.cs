/*
 * Extension methods over "name:=value" parameter strings that forward every call to
 * belnetor.Data.StringExpression, so the parsing and formatting rules come from there.
 */
using System.Collections.Generic;

namespace belnetor.Shared.FromSage
{
    /// <summary>
    /// Parameter strings in the form "name:=value;name2:=value2" (job and MDE configurations); the
    /// parsing is belnetor.Data.StringExpression's.
    /// </summary>
    public static class StringExpression
    {
        public static string GetParameter(this string line, string param, string defaultValue) => belnetor.Data.StringExpression.GetParameter(line, param, defaultValue);

        /// <summary>
        /// A missing parameter yields string.Empty instead of a caller-chosen default.
        /// </summary>
        public static string GetParameter(this string line, string param) => GetParameter(line, param, string.Empty);

        /// <summary>
        /// The firstPosition flag is passed on unchanged.
        /// </summary>
        public static string SetParameter(this string expression, string parameter, string value, bool firstPosition = false) => belnetor.Data.StringExpression.SetParameter(expression, parameter, value, firstPosition);

        public static string RemoveParameter(this string expression, string parameter) => belnetor.Data.StringExpression.RemoveParameter(expression, parameter);

        public static Dictionary<string, string> GetNotEmptyParameters(this string expression) => belnetor.Data.StringExpression.GetNotEmptyParameters(expression);
    }
}
