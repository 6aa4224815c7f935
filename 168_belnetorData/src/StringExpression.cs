using System;
using System.Linq;

namespace belnetor.Data
{
    public static class StringExpression
    {
        /// <summary>
        /// Liefert den Wert eines Parameters im angegebenen String
        /// </summary>
        /// <param name="line">Parameter String in Estringsyntax</param>
        /// <param name="param">Parametername</param>
        /// <param name="defaultValue">Rückgabe falls der Parameter nicht gefunden wird</param>
        public static string GetParameter(string line, string param, string defaultValue)
        {
            // Walks each occurrence of the name, including matches inside longer names, until one
            // is followed by optional spaces and ":=". For example, "a:=1;b:= 2" with "b" gives
            // "2".
            for (int si = line.IndexOf(param); si >= 0; si = line.IndexOf(param, si + 1))
            {
                int spos = si + param.Length;

                // A name at the very end of the line, or followed only by spaces, is skipped.
                while (spos < line.Length && line[spos] == ' ')
                    spos = spos + 1;

                if (spos + 1 < line.Length && line[spos] == ':' && line[spos + 1] == '=')
                {
                    spos = spos + 2;
                    int epos = line.IndexOf(';', spos);
                    if (epos == -1)
                        return line.Substring(spos, line.Length - spos).Trim();
                    else
                        return line.Substring(spos, epos - spos).Trim();
                }
            }

            // Returned only when no occurrence is followed by ":=".
            return defaultValue;
        }

        /// <summary>
        /// The presence check looks for a segment starting exactly with "name:=", the same form
        /// that RemoveParameter removes.
        /// </summary>
        public static string SetParameter(string expression, string parameter, string value, bool firstPosition = false)
        {
            string result;

            if (!expression.Split(';').Any(s => s.StartsWith(parameter + ":=")))
            {
                if (firstPosition)
                    result = $"{parameter}:={value};{expression}";
                else
                    result = $"{expression};{parameter}:={value}";
            }
            else
            {
                if (firstPosition)
                {
                    // firstPosition removes the entry and re-adds it in front. The recursion ends
                    // because the name is gone after removal.
                    result = RemoveParameter(expression, parameter);
                    return SetParameter(result, parameter, value, firstPosition);
                }
                else
                {
                    // Replaces each segment starting with "name:=". For example, "a:=1;b:=2" with
                    // b set to 3 gives "a:=1;b:=3".
                    result = string.Join(";", expression.Split(';').Select(s => s.StartsWith(parameter + ":=")
                        ? string.Format("{0}:={1}", parameter, value)
                        : s));
                }
            }

            // Strips the leading separator left when the expression was empty.
            if (result.StartsWith(";"))
                result = result.Substring(1);

            return result;
        }

        public static string RemoveParameter(string expression, string parameter)
        {
            if (expression.IndexOf(parameter) < 0)
                return expression;

            // Removes only segments starting exactly with "name:=", which are case-sensitive and
            // must have no leading spaces.
            return string.Join(";", expression.Split(';').Where(s => !s.StartsWith(parameter + ":=")));
        }

        public static System.Collections.Generic.Dictionary<string, string> GetNotEmptyParameters(string expression)
        {
            var result = new System.Collections.Generic.Dictionary<string, string>();
            foreach (var item in expression.Split(';'))
            {
                // IndexOf > 0 skips segments starting with ":=". A repeated name makes Add throw,
                // and only the text up to a second ":=" is kept.
                if (item.Trim().Length > 0 && item.IndexOf(":=") > 0)
                {
                    var v = item.Split(new string[] { ":=" }, StringSplitOptions.None);

                    if (!string.IsNullOrWhiteSpace(v[0]) && !string.IsNullOrWhiteSpace(v[1]))
                        result.Add(v[0], v[1]);
                }
            }
            return result;
        }

    }
}
