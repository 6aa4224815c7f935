// Stand-in for the Renlarex host: conversion helper and credentials (Renlarex.Core.Tools).
using System;
using System.Globalization;

namespace Renlarex.Core.Tools
{
    public static class ConversionHelper
    {
        public static bool IsNullValue(object value) => value == null || value is DBNull;

        /// <summary>The text of an HTML fragment: line breaks for br/p/div, tags dropped, entities decoded.</summary>
        public static string HtmlToPlainText(string html)
        {
            if (string.IsNullOrEmpty(html)) return string.Empty;
            var text = System.Text.RegularExpressions.Regex.Replace(html, @"<\s*(br|/p|/div)\s*/?>", "\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            text = System.Text.RegularExpressions.Regex.Replace(text, "<[^>]*>", string.Empty);
            return System.Net.WebUtility.HtmlDecode(text).Trim();
        }

        private static bool IsEmpty(object value) => IsNullValue(value) || (value is string s && s.Trim().Length == 0);

        public static string ToString(object value) => IsNullValue(value) ? string.Empty : Convert.ToString(value, CultureInfo.CurrentCulture);
        /// <summary>ToString as an extension (128).</summary>
        public static string ToStr(this object value) => ToString(value);

        /// <summary>RTF of an HTML text: tags dropped (a line break for br, p and div ends), entities decoded, as plain text in Arial 10.</summary>
        public static string HtmlToRtf(string html)
        {
            var text = System.Text.RegularExpressions.Regex.Replace(html ?? string.Empty, @"<\s*br\s*/?>|</\s*(p|div)\s*>", "\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            text = System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(text, "<[^>]*>", string.Empty)).TrimEnd('\n');
            return PlainTextToRtf(text, "Arial", 10);
        }

        /// <summary>Plain text as an RTF document in the given font (Arial when null) and point size; lines become paragraphs.</summary>
        public static string PlainTextToRtf(string text, string fontName, int fontSize)
        {
            var body = new System.Text.StringBuilder();
            foreach (var c in (text ?? string.Empty).Replace("\r\n", "\n"))
            {
                if (c == '\\' || c == '{' || c == '}') body.Append('\\').Append(c);
                else if (c == '\n') body.Append("\\par ");
                else if (c > 127) body.Append("\\u").Append((int)c).Append('?');
                else body.Append(c);
            }
            return "{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0 " + (fontName ?? "Arial") + ";}}\\fs" + fontSize * 2 + " " + body + "}";
        }

        /// <summary>The text of an RTF document: paragraphs become lines, font/colour tables and control words are dropped.</summary>
        public static string RtfToPlainText(string rtf)
        {
            if (string.IsNullOrEmpty(rtf)) return string.Empty;
            var text = new System.Text.StringBuilder();
            int depth = 0, skipDepth = int.MaxValue;
            for (int i = 0; i < rtf.Length; i++)
            {
                char c = rtf[i];
                if (c == '{') { depth++; if (skipDepth == int.MaxValue && i + 2 < rtf.Length && rtf[i + 1] == '\\' && (rtf.IndexOf("\\fonttbl", i, StringComparison.Ordinal) == i + 1 || rtf.IndexOf("\\colortbl", i, StringComparison.Ordinal) == i + 1 || rtf[i + 2] == '*')) skipDepth = depth; continue; }
                if (c == '}') { if (depth == skipDepth) skipDepth = int.MaxValue; depth--; continue; }
                if (c == '\r' || c == '\n') continue;
                if (c == '\\' && i + 1 < rtf.Length)
                {
                    char n = rtf[i + 1];
                    if (n == '\\' || n == '{' || n == '}') { if (depth < skipDepth) text.Append(n); i++; continue; }
                    int j = i + 1;
                    while (j < rtf.Length && char.IsLetter(rtf[j])) j++;
                    string word = rtf.Substring(i + 1, j - i - 1);
                    int k = j;
                    if (k < rtf.Length && (rtf[k] == '-' || char.IsDigit(rtf[k]))) { k++; while (k < rtf.Length && char.IsDigit(rtf[k])) k++; }
                    string arg = rtf.Substring(j, k - j);
                    if (k < rtf.Length && rtf[k] == ' ') k++;
                    if (depth < skipDepth)
                    {
                        if (word == "par" || word == "line") text.Append(Environment.NewLine);
                        else if (word == "tab") text.Append('\t');
                        else if (word == "u" && arg.Length > 0) { text.Append((char)int.Parse(arg, CultureInfo.InvariantCulture)); if (k < rtf.Length && rtf[k] == '?') k++; }
                    }
                    i = k - 1;
                    continue;
                }
                if (depth < skipDepth) text.Append(c);
            }
            return text.ToString().TrimEnd();
        }

        public static bool ToBoolean(object value)
        {
            if (IsEmpty(value)) return false;
            if (value is bool b) return b;
            if (value is string s)
            {
                if (bool.TryParse(s.Trim(), out var pb)) return pb;
                return double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, out var d) && d != 0;
            }
            return Convert.ToDouble(value, CultureInfo.InvariantCulture) != 0;
        }

        /// <summary>The ERP stores booleans as smallint -1 (true) / 0 (false).</summary>
        public static short ToDBBoolean(object value) => (short)(ToBoolean(value) ? -1 : 0);

        public static short ToInt16(object value) => IsEmpty(value) ? (short)0 : (value is bool b ? (short)(b ? -1 : 0) : Convert.ToInt16(ToNumber(value), CultureInfo.InvariantCulture));
        public static short ToShort(object value) => ToInt16(value);
        public static int ToInt32(object value) => IsEmpty(value) ? 0 : (value is bool b ? (b ? -1 : 0) : value is DateTime dt ? (int)dt.ToOADate() : Convert.ToInt32(ToNumber(value), CultureInfo.InvariantCulture));
        public static long ToInt64(object value) => IsEmpty(value) ? 0 : Convert.ToInt64(ToNumber(value), CultureInfo.InvariantCulture);
        public static byte ToByte(object value) => IsEmpty(value) ? (byte)0 : Convert.ToByte(ToNumber(value), CultureInfo.InvariantCulture);
        public static decimal ToDecimal(object value) => IsEmpty(value) ? 0m : value is DateTime dt ? (decimal)dt.ToOADate() : Convert.ToDecimal(ToNumber(value), CultureInfo.InvariantCulture);
        public static double ToDouble(object value) => IsEmpty(value) ? 0d : Convert.ToDouble(ToNumber(value), CultureInfo.InvariantCulture);
        public static float ToSingle(object value) => (float)ToDouble(value);
        /// <summary>With ignoreGlobalization a text is read with the invariant culture (as ToDecimal).</summary>
        public static double ToDouble(object value, bool ignoreGlobalization) =>
            ignoreGlobalization && value is string s ? (s.Trim().Length == 0 ? 0d : double.Parse(s.Trim(), NumberStyles.Any, CultureInfo.InvariantCulture)) : ToDouble(value);
        public static float ToSingle(object value, bool ignoreGlobalization) => (float)ToDouble(value, ignoreGlobalization);

        public static DateTime ToDateTime(object value)
        {
            if (IsEmpty(value)) return DateTime.MinValue;
            if (value is DateTime d) return d;
            if (value is double od) return DateTime.FromOADate(od);
            var s = Convert.ToString(value, CultureInfo.InvariantCulture);
            if (DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, out var r)) return r;
            return DateTime.Parse(s, CultureInfo.InvariantCulture);
        }

        /// <summary>With ignoreGlobalization a text is read with the invariant culture ("0.2").</summary>
        public static decimal ToDecimal(object value, bool ignoreGlobalization) =>
            ignoreGlobalization && value is string s ? (s.Trim().Length == 0 ? 0m : decimal.Parse(s.Trim(), NumberStyles.Any, CultureInfo.InvariantCulture)) : ToDecimal(value);

        /// <summary>With useCurrentCulture false the value is written with the invariant culture.</summary>
        public static string ToString(object value, bool useCurrentCulture) =>
            IsNullValue(value) ? string.Empty : Convert.ToString(value, useCurrentCulture ? CultureInfo.CurrentCulture : CultureInfo.InvariantCulture);

        public static object ReplaceNullByArgument(object value, object argument) => IsNullValue(value) ? argument : value;
        public static T ReplaceNullByArgument<T>(object value, T argument) =>
            IsNullValue(value) ? argument : value is T t ? t : (T)Convert.ChangeType(value, typeof(T), System.Globalization.CultureInfo.InvariantCulture);
        public static object EmptyStringToNull(object value) => IsEmpty(value) ? null : value;
        public static string EmptyStringToNull(string value) => string.IsNullOrEmpty(value) ? null : value;

        // Numbers in text are read in the current culture first (as the host does), then invariant.
        private static object ToNumber(object value)
        {
            if (!(value is string s)) return value;
            s = s.Trim();
            if (decimal.TryParse(s, NumberStyles.Any, CultureInfo.CurrentCulture, out var d)) return Math.Round(d, 10);
            return decimal.Parse(s, NumberStyles.Any, CultureInfo.InvariantCulture);
        }
    }

    public class NamePasswordCredential
    {
        public NamePasswordCredential(string name, string password)
        {
            Name = name;
            Password = password;
        }
        public string Name { get; }
        public string Password { get; }
        /// <summary>The stand-in logs in by name and password only.</summary>
        public bool UseIntegratedSecurity => false;
    }

    public class SecureCredential
    {
        public SecureCredential(NamePasswordCredential credential) { Credential = credential; }
        public NamePasswordCredential Credential { get; }
        public string Name => Credential?.Name;
        /// <summary>The password as the host hands it out (read-only SecureString).</summary>
        public System.Security.SecureString Password
        {
            get
            {
                var secure = new System.Security.SecureString();
                foreach (var c in Credential?.Password ?? string.Empty) secure.AppendChar(c);
                secure.MakeReadOnly();
                return secure;
            }
        }
        public bool UseIntegratedSecurity => Credential?.UseIntegratedSecurity ?? false;
    }
}
