/*
 * Reads and edits name:=value pairs held in one semicolon-separated string. GetParameter scans the
 * raw text for the name, allows spaces before ":=", and returns the trimmed value or a default.
 * SetParameter, RemoveParameter and GetNotEmptyParameters instead split on ';' and match only
 * segments that start with exactly "name:=". SetParameter either rewrites matching segments in
 * place or, for the first position, removes them through RemoveParameter and prepends a fresh
 * pair.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Extensions.Data.FromSage
{
    /// <summary>
    /// Class for some static StringExpression things which Sage provides to manipulate data. (What a bull they don't use real objects here.
    /// </summary>
    public static class StringExpression
    {
        public static string GetParameter(string line, string param, string defaultValue)
        {
            int i;
            int f;
            // Each occurrence of the name is tried in turn, and one not followed by ":=" moves the
            // search on by one character. For example, with line "a:=1; b := 2" and param "b":
            // f=6, the spaces are skipped to i=8, the value starts at 10, no ';' follows, and the
            // result is "2".
            for (f = line.IndexOf(param); f >= 0; f = line.IndexOf(param, f + 1))
            {
                i = f + param.Length;
                while (i < line.Length && line[i] == ' ')
                    i++;
                // Checking i + 1 keeps both the ':' and '=' reads inside the string.
                if (i + 1 < line.Length && line[i] == ':' && line[i + 1] == '=')
                {
                    i = i + 2;
                    int m = line.IndexOf(';', i);
                    if (m == -1)
                    {
                        return line.Substring(i).Trim();
                    }
                    return line.Substring(i, m - i).Trim();
                }
            }
            return defaultValue;
        }

        public static string SetParameter(string expression, string parameter, string value, bool firstPosition = false)
        {
            string nExpression;
            // A segment such as " name:=x" or "name :=x" does not count as present, so a second
            // pair is added.
            if (!expression.Split(';').Any(s => s.StartsWith(parameter + ":=")))
            {
                if (firstPosition)
                    nExpression = parameter + ":=" + value + ";" + expression;
                else
                    nExpression = expression + ";" + parameter + ":=" + value;
            }
            else
            {
                if (firstPosition)
                {
                    expression = RemoveParameter(expression, parameter);
                    nExpression = parameter + ":=" + value + ";" + expression;
                }
                else
                {
                    // Every matching segment is replaced, so duplicates all take the new value.
                    nExpression = String.Join(";", expression.Split(';').Select(s => s.StartsWith(parameter + ":=") ? String.Format("{0}:={1}", parameter, value) : s));
                }
            }

            // Appending to an empty expression gives ";a:=1", which is trimmed here to "a:=1". A
            // trailing ';' left by prepending to an empty expression is kept.
            if (nExpression.StartsWith(";"))
                nExpression = nExpression.Substring(1);

            return nExpression;
        }

        /// <summary>
        /// Removes the specified parameter.
        /// </summary>
        /// <param name="expression">Filter expression.</param>
        /// <param name="parameter">Parameter to remove.</param>
        public static string RemoveParameter(string expression, string parameter)
        {
            if (expression.IndexOf(parameter) < 0)
                return expression;
            else
            {
                String[] exps = expression.Split(';');
                // Empty segments survive, so "a:=1;;b:=2" keeps its double semicolon.
                string result = String.Join(";", exps.Where(s => !s.StartsWith(parameter + ":=")));
                return result;
            }
        }


        /// <summary>
        /// Gets all the not empty key and Value parameters in a ";" separated string.
        /// </summary>
        /// <param name="expression">The expression.</param>
        public static Dictionary<string, string> GetNotEmptyParameters(string expression)
        {
            Dictionary<string, string> parameters = new Dictionary<string, string>();
            // expressions are usually eperated with ;
            string[] keyValues = expression.Split(';');
            foreach (var kV in keyValues)
            {
                if (kV.Trim().Length > 0 && kV.IndexOf(":=") >= 0)
                {
                    // Keys and values are not trimmed. Text after a second ":=" is dropped, and a
                    // repeated key makes Dictionary.Add throw.
                    string[] c = kV.Split(new string[] { ":=" }, StringSplitOptions.None);
                    if (!string.IsNullOrWhiteSpace(c[0]) && !string.IsNullOrWhiteSpace(c[1]))
                        parameters.Add(c[0], c[1]);
                }
            }
            return parameters;
        }
    }
}
